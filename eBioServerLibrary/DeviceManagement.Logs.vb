Imports System.Text.RegularExpressions
Imports eBioServerLibrary.Data.Admin
Imports eBioServerLibrary.Data.Common
Imports eBioServerLibrary.Data.Master

Namespace Manage

    Partial Public Class DeviceManagement

        ''' <summary>Verification mode names by code (VerificationModes).</summary>
        Public Shared Sub GetVerificationMode(ByVal dictVerifyMode As Dictionary(Of String, String))
            ' The caller's dictionary is filled by indexer, so a code already present is
            ' overwritten rather than raising an error. A failing query is not caught here and
            ' reaches the caller.
            For Each dr As DataRow In DatabaseConnection.Query("", "SELECT Code, Name FROM VerificationModes").Rows
                dictVerifyMode(CStr(dr("Code"))) = CStr(dr("Name"))
            Next
        End Sub

        ''' <summary>Attendance state names by code (AttendanceStates).</summary>
        Public Shared Sub GetAttendanceStates(ByVal dictAttendanceState As Dictionary(Of String, String))
            For Each dr As DataRow In DatabaseConnection.Query("", "SELECT Code, Name FROM AttendanceStates").Rows
                dictAttendanceState(CStr(dr("Code"))) = CStr(dr("Name"))
            Next
        End Sub

        ''' <summary>
        ''' The month's logs, latest first, of one terminal (DeviceId "0": all), at most DataLimit rows.
        ''' Criteria is the page's condition on the log table dl; its #date# literals become timestamps.
        ''' </summary>
        Public Shared Sub GetDeviceLogList(ByRef dvLogs As DataView, ByVal Month As String, ByVal Year As String, ByVal DeviceId As String, ByVal objErrorObj As ErrorObj, ByVal DataLimit As String, ByVal Criteria As String)
            Try
                ' The month's log table name comes from the database function DeviceLogTable. A
                ' Month or Year that CInt cannot convert throws, and the error ends up in
                ' objErrorObj.
                Dim strTable As String = CStr(DatabaseConnection.Scalar("", "SELECT DeviceLogTable(@m, @y)", "@m", CInt(Month), "@y", CInt(Year)))
                ' Each #...# becomes a timestamp literal, with spaces inside the marks trimmed:
                ' "dl.LogDate >= # x #" becomes "dl.LogDate >= 'x'::timestamp". A lone # is left
                ' as it is.
                Dim strWhere As String = Regex.Replace(Criteria, "#\s*([^#]*?)\s*#", "'$1'::timestamp")
                ' The parentheses keep an OR inside Criteria from escaping the device test.
                If strWhere.Trim() <> "" Then strWhere = " AND (" & strWhere & ")"
                ' The table name is spliced into the SQL because parameters cannot name tables,
                ' and it is also returned as TableName in each row for GetDeviceLogPhotoById. Val
                ' turns "0", "" or plain text into 0, which selects every terminal, while "12x"
                ' gives 12. The LEFT JOIN keeps logs whose terminal row is gone, with a null name
                ' and serial.
                Dim dt As DataTable = DatabaseConnection.Query("",
                    "SELECT dl.DeviceLogId, dl.DownloadDate, dl.DeviceId, dl.UserId, dl.LogDate, d.DeviceSName, d.SerialNumber AS DeviceSNo, " &
                    "dl.C1, dl.C4, dl.C5, dl.FileName, @t AS TableName FROM " & strTable & " dl LEFT JOIN Devices d ON d.DeviceId = dl.DeviceId " &
                    "WHERE (@d = 0 OR dl.DeviceId = @d)" & strWhere & " ORDER BY dl.LogDate DESC, dl.DeviceLogId DESC LIMIT @n",
                    "@t", strTable, "@d", CInt(Val(DeviceId)), "@n", CInt(DataLimit))
                dvLogs = dt.DefaultView
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

        ''' <summary>The photo stored with a log of the month table TableName; Nothing when it has none.</summary>
        Public Shared Sub GetDeviceLogPhotoById(ByRef bytPhoto As Byte(), ByVal TableName As String, ByVal DeviceLogId As String, ByVal objErrorObj As ErrorObj, ByVal TopSize As String, ByVal Thumbnail As String)
            Try
                ' Scalar yields Nothing when no log has this id, and DBNull when the photo column
                ' is null. Neither is a Byte(), so both cases give Nothing.
                Dim value As Object = DatabaseConnection.Scalar("", "SELECT AttendancePhoto FROM " & TableName & " WHERE DeviceLogId=@id", "@id", CInt(DeviceLogId))
                bytPhoto = If(TypeOf value Is Byte(), CType(value, Byte()), Nothing)
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

    End Class

    Public Class ManualEntryManagement

        ''' <summary>The terminals as RecordList items: Id the DeviceId, Name the short name.</summary>
        Public Shared Sub GetDeviceList(ByVal lstDevices As ArrayList, ByVal objErrorObj As ErrorObj, ByVal FilterExpression As String)
            Try
                Dim sql As String = "SELECT DeviceId, DeviceSName FROM Devices"
                ' Unlike the employee queries, a blank filter here means every terminal. Rows are
                ' appended to lstDevices without clearing it, and a null DeviceSName throws in
                ' CStr, leaving the list partly filled.
                If FilterExpression.Trim() <> "" Then sql &= " WHERE " & FilterExpression
                For Each dr As DataRow In DatabaseConnection.Query("", sql & " ORDER BY DeviceSName, DeviceId").Rows
                    lstDevices.Add(New RecordList With {.Id = CInt(dr("DeviceId")), .Name = CStr(dr("DeviceSName"))})
                Next
            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End Sub

    End Class

End Namespace
