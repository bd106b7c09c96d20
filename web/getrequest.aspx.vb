Imports eBioServerLibrary
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml

Partial Class getrequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
    
    Private Shared Lock As New Object()
    ''' <summary>
    ''' Being Shared, one settings object serves every request to this page; each request passes it
    ''' to GetMasterSettingsDetails before building the device activation metadata.
    ''' </summary>
    Shared ObjMasterSettings As New eBioServerLibrary.Data.Admin.MasterSettings
    
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        Dim SerialNumber As String = Request.QueryString("SN")
        ' When the ping update reports an error message, the request is redirected to
        ' aaaaaaaaaaa.aspx and no commands are sent to the device.
        If Not UpdateDeviceLastPing(SerialNumber) Then
            Response.Redirect("aaaaaaaaaaa.aspx")
        End If

        Response.ContentType = "text/plain"

        Response.ContentType = "text/plain"

        Try
            Dim ObjErrorMsg As New eBioServerLibrary.Data.Common.ErrorObj
            
            Dim ObjDeviceCommandlist As New ArrayList
            eBioServerLibrary.Manage.MasterSettingsManagement.GetMasterSettingsDetails(ObjMasterSettings, ObjErrorMsg, False)

            Dim ModifiedDate As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")


            '---- Update Device Last ping
            eBioServerLibrary.Manage.DeviceManagement.UpdateDeviceLastPingBySerialNumber(SerialNumber, ModifiedDate, ObjErrorMsg)


            Dim ObjDeviceCommand As New eBioServerLibrary.Data.Master.DeviceCommand
            eBioServerLibrary.Manage.DeviceManagement.GetDeviceCommandsBySerialNumber(SerialNumber, ObjDeviceCommandlist, ObjErrorMsg)
            Dim VarDevicetobeActivated As Boolean = False
            Dim DeviceId As Integer = 0
            Dim DeviceCode As String = ""
            Dim DevToActCode As String = ""
            ' DeviceId stays 0 for an unknown serial number, which leaves activation false, so
            ' every pending command for that serial is marked "W-Error" below.
            eBioServerLibrary.Manage.DeviceManagement.GetDeviceIdBySerialNumber(SerialNumber, DeviceId, ObjErrorMsg, DeviceCode)

            If DeviceId <> 0 Then
                Dim RetMsg As String = ""
                'Checking the activation code

                Dim ObjDT As New DataTable("SourceTableName")
                Dim DeviceActivationWebRef As DeviceActivationReference.DeviceActivationCodeWebService
                eBioServerLibrary.Manage.DeviceManagement.CreateMetaDatatableForDeviceActivationService(ObjDT, SerialNumber, ObjMasterSettings)
                eBioServerLibrary.Manage.ServiceManagement.GetActualDeviceActivationCode(SerialNumber, DevToActCode)
                ' The web service is called only when the stored device code differs from the one
                ' returned by GetActualDeviceActivationCode.
                If DeviceCode <> DevToActCode Then
                    Try
                        DeviceActivationWebRef = New DeviceActivationReference.DeviceActivationCodeWebService
                        DeviceActivationWebRef.Timeout = 10000
                        RetMsg = DeviceActivationWebRef.CheckForDeviceActivationCode(ObjDT, DeviceCode)
                        ' Whatever DeviceCode holds after the service call is saved against the
                        ' device, unless it is empty.
                        If DeviceCode <> "" Then
                            ObjErrorMsg = New eBioServerLibrary.Data.Common.ErrorObj
                            eBioServerLibrary.Manage.DeviceManagement.UpdateDeviceActivationCodeBySerialNumber(DeviceId, DeviceCode, ObjErrorMsg)
                        End If
                    Catch ex As Exception
                        ' A failed or timed-out service call, with its 10-second timeout, leaves
                        ' RetMsg empty, and an empty RetMsg lets the device count as activated.
                        RetMsg = ""
                    End Try
                Else
                    RetMsg = "Already exists in DB"
                End If

                ' A non-empty reply activates the device only if its code now matches the expected
                ' code; "Already exists in DB" always does, because that branch was taken on a
                ' match.
                If RetMsg <> "" Then
                    If DeviceCode = DevToActCode Then
                        VarDevicetobeActivated = True
                    End If
                Else
                    VarDevicetobeActivated = True
                End If

            End If
            For Each ObjDeviceCommand In ObjDeviceCommandlist
                Dim LongHour As Long
                If VarDevicetobeActivated = True Then
                    ' DateDiff counts hour boundaries since the command was created; a command
                    ' created 30 hours ago gives 30 and is marked "Time Expired" with status time
                    ' 1900-01-01 instead of being sent.
                    LongHour = DateDiff(DateInterval.Hour, ObjDeviceCommand.CreationDate, DateTime.Now)
                    If LongHour <= 24 Then
                        If ObjDeviceCommand.Title.Contains("Face") Then
                            If eBioServerLibrary.DatabaseConnection.DBTypeCode = "123" Then
                                ' For face commands under DBTypeCode "123", the face part is
                                ' appended before the placeholder is replaced, so a "UniqueId" in
                                ' either part receives the command id.
                                ObjDeviceCommand.DeviceCommand = ObjDeviceCommand.DeviceCommand & ObjDeviceCommand.DeviceCommandFace 'To add Command for Face Details
                                ObjDeviceCommand.DeviceCommand = ObjDeviceCommand.DeviceCommand.ToString().Replace("UniqueId", ObjDeviceCommand.DeviceCommandId)
                                Response.Write(ObjDeviceCommand.DeviceCommand)
                            Else
                                ObjDeviceCommand.DeviceCommand = ObjDeviceCommand.DeviceCommand.ToString.Replace("UniqueId", ObjDeviceCommand.DeviceCommandId)

                                Response.Write(ObjDeviceCommand.DeviceCommand)
                            End If
                        Else
                            If eBioServerLibrary.DatabaseConnection.DBTypeCode = "123" Then
                                If ObjDeviceCommand.Title.Contains("Add User Pic") Then
                                    Try

                                        Dim strpicpath As String = ""
                                        Dim strUserBioPic As String = ""
                                        Dim Bytetobepic() As Byte = Nothing
                                        Dim strsplit() As String = ObjDeviceCommand.DeviceCommand.Split("=")
                                        ' The employee device code is the text after the first
                                        ' "="; with "FileName" and tab characters removed, a
                                        ' command such as "X=FileName7" yields "7".
                                        Dim str As String = strsplit(1).ToString.Replace("FileName", "")
                                        str = str.Replace(Chr(9), "")
                                        eBioServerLibrary.Manage.DeviceManagement.GetEmployeeBioPicByEmployeeDeviceCode(str, strUserBioPic, ObjErrorMsg, Bytetobepic)
                                        Try
                                            ' Convert.ToBase64String throws on a null array, and
                                            ' the empty Catch then leaves the picture text empty,
                                            ' so the command is still sent with just a line feed
                                            ' appended.
                                            strpicpath = Convert.ToBase64String(Bytetobepic)
                                        Catch ex As Exception

                                        End Try
                                        ObjDeviceCommand.DeviceCommand = ObjDeviceCommand.DeviceCommand & strpicpath & vbLf
                                        ObjDeviceCommand.DeviceCommand = ObjDeviceCommand.DeviceCommand.ToString.Replace("UniqueId", ObjDeviceCommand.DeviceCommandId)
                                        Response.Write(ObjDeviceCommand.DeviceCommand)

                                    Catch ex As Exception

                                    End Try
                                Else
                                    ObjDeviceCommand.DeviceCommand = ObjDeviceCommand.DeviceCommand.ToString.Replace("UniqueId", ObjDeviceCommand.DeviceCommandId)
                                    Response.Write(ObjDeviceCommand.DeviceCommand)
                                End If
                            Else
                                ObjDeviceCommand.DeviceCommand = ObjDeviceCommand.DeviceCommand.ToString.Replace("UniqueId", ObjDeviceCommand.DeviceCommandId)
                                Response.Write(ObjDeviceCommand.DeviceCommand)
                            End If
                        End If
                    Else
                        Dim StatusTime As String = "1900-01-01"
                        eBioServerLibrary.Manage.DeviceManagement.UpdateDeviceCommandStatus(ObjDeviceCommand.DeviceCommandId, "Time Expired", StatusTime, ObjErrorMsg)
                    End If

                Else
                    Dim StatusTime As String = "1900-01-01"
                    eBioServerLibrary.Manage.DeviceManagement.UpdateDeviceCommandStatus(ObjDeviceCommand.DeviceCommandId, "W-Error", StatusTime, ObjErrorMsg)
                End If
            Next

            ' "OK" and a line feed follow the commands only when the whole loop finished; on an
            ' exception, the error is logged against the serial number instead, and any text
            ' already written stays in the response.
            Response.Write("OK" & vbLf)

        Catch ex As Exception
            Dim ObjErrorObj As New eBioServerLibrary.Data.Common.ErrorObj
            eBioServerLibrary.Manage.DeviceManagement.AddDeviceErrorMessage(Request.QueryString("SN"), "from getrequest:-" & ex.Message, ex.Message, Date.Now.ToString("yyyy-MM-dd HH:mm"), ObjErrorObj)
        End Try

        
        ' Flush and End sit outside the Try, so the response is always closed here and the
        ' ThreadAbortException that Response.End raises is not caught by the handler above.
        Response.Flush()
        Response.End()

    End Sub

    ''' <summary>
    ''' UpdateDeviceLastPing writes the current time as the device's last ping, and it treats a
    ''' non-empty error message as failure.
    ''' </summary>
    Function UpdateDeviceLastPing(ByVal SerialNumber As String) As Boolean

        Dim ObjErrorMsg As New eBioServerLibrary.Data.Common.ErrorObj
        Dim ModifiedDate As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")

        '---- Update Device Last ping
        eBioServerLibrary.Manage.DeviceManagement.UpdateDeviceLastPingBySerialNumber(SerialNumber, ModifiedDate, ObjErrorMsg)

        If ObjErrorMsg.Message <> "" Then
            Return False
        Else
            Return True
        End If

    End Function

End Class
