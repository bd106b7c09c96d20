Namespace Data.Common

    ''' <summary>
    ''' Methods in Manage catch exceptions and put the exception text in Message instead of
    ''' throwing, so callers test Message after each call; some also write their own text, such as
    ''' "Employee not found.".
    ''' </summary>
    Public Class ErrorObj
        ''' <summary>
        ''' Starting empty matters: EmployeeManagement.CodeTaken reports a clash whenever Message is
        ''' non-empty, so an ErrorObj still holding text from an earlier call makes AddEmployee and
        ''' UpdateEmployeeById return without writing.
        ''' </summary>
        Public Property Message As String = ""
    End Class

    ''' <summary>
    ''' A plain Id and Name pair used as a list item.
    ''' </summary>
    Public Class RecordList
        Public Property Id As Integer
        Public Property Name As String = ""
    End Class

End Namespace

Namespace Data.Admin

    Public Class User
        Public Property UserId As Integer
        Public Property Login As String = ""
        Public Property Password As String = ""
        Public Property APassword As String = ""
        Public Property NewPassword As String = ""
        Public Property MigrateToOtherCryptography As Integer = 1
        Public Property PermissionNameList As New List(Of String)
    End Class

    ''' <summary>
    ''' CreateMetaDatatableForDeviceActivationService copies ActivationCode and Version from this
    ''' object into the row it builds for a terminal.
    ''' </summary>
    Public Class MasterSettings
        Public Property Version As String = ""
        ''' <summary>The stored licence key; LiecenecKey is the same value under the name the sign-in page reads.</summary>
        Public Property License As String = ""
        Public Property LiecenecKey As String
            Get
                Return License
            End Get
            Set(value As String)
                License = value
            End Set
        End Property
        Public Property ActivationCode As String = ""
        Public Property LicenseStatus As String = ""
        ''' <summary>
        ''' Like any Date property, ExpiryDate holds Date.MinValue until it is assigned.
        ''' </summary>
        Public Property ExpiryDate As Date
        Public Property IsValidLicense As Boolean
        Public Property LEmployees As Integer
        Public Property LDevices As Integer
        Public Property WebhookURL As String = ""
        Public Property WebhookEncryptionPassword As String = ""
        Public Property WebhookBackMonthProcess As Integer
    End Class

    ''' <summary>Connection details of a parallel export database; nothing here configures them.</summary>
    Public Class ParallelDatabaseDetails
    End Class

End Namespace

Namespace Data.Master

    ''' <summary>
    ''' AddDevice and UpdateDeviceById read these properties by reflection through the names in
    ''' DeviceManagement.DeviceColumns, so each property named there must keep matching a Devices
    ''' column. DeviceId is not in that list and comes back from the insert.
    ''' </summary>
    Public Class Device
        Public Property DeviceId As Integer
        Public Property DeviceFName As String = ""
        Public Property DeviceSName As String = ""
        Public Property SerialNumber As String = ""
        Public Property ConnectionType As String = ""
        Public Property IpAddress As String = ""
        Public Property BaudRate As String = ""
        Public Property ComPort As String = ""
        Public Property DeviceLocation As String = ""
        Public Property TimeZone As String = ""
        ''' <summary>
        ''' GetDeviceDetails reports a terminal Online only when this text is all digits and the
        ''' last ping falls within that many seconds; "60" with a ping 30 seconds ago gives Online.
        ''' </summary>
        Public Property TimeOut As String = ""
        Public Property DeviceDirection As String = ""
        Public Property FaceDeviceType As String = ""
        Public Property DeviceType As String = ""
        Public Property CommKey As String = ""
        Public Property DeviceActivationCode As String = ""
    End Class

    ''' <summary>
    ''' GetDeviceCommandsBySerialNumber fills every property here except DeviceCommandFace, which it
    ''' sets only on the "123" database when DeviceFaceBioId is "121".
    ''' </summary>
    Public Class DeviceCommand
        Public Property DeviceCommandId As Integer
        Public Property Title As String = ""
        Public Property Type As String = ""
        Public Property DeviceCommand As String = ""
        Public Property CreationDate As Date
        Public Property DeviceCommandFace As String = ""
        Public Property DeviceFaceBio As String = ""
        ''' <summary>
        ''' DeviceFaceBioId is kept as text and compared with the string "121", so a value with
        ''' leading zeros or spaces does not match.
        ''' </summary>
        Public Property DeviceFaceBioId As String = "0"
    End Class

    ''' <summary>
    ''' EmployeeManagement uses only EmployeeId and the fields from EmployeeName to LastModifiedBy.
    ''' It does not read or write the company, shift, date and profile fields below.
    ''' </summary>
    Public Class Employee
        Public Property EmployeeId As Integer
        Public Property EmployeeName As String = ""
        Public Property EmployeeCode As String = ""
        ''' <summary>
        ''' DeviceCode is stored in the EmployeeCodeInDevice column. CodeTaken refuses a value that
        ''' another employee already has, as it does for EmployeeCode.
        ''' </summary>
        Public Property DeviceCode As String = ""
        Public Property EmployeeRFIDNumber As String = ""
        Public Property EmployeeDevicePassword As String = ""
        Public Property EmployeeDeviceGroup As String = ""
        ''' <summary>
        ''' Privilege is stored in column C7.
        ''' </summary>
        Public Property Privilege As String = "0"
        Public Property DeviceExpiryRule As Integer
        Public Property DeviceExpirySartDate As String = ""
        Public Property DeviceExpiryEndDate As String = ""
        Public Property Status As String = ""
        Public Property LastModifiedBy As String = ""
        Public Property CompanyId As Integer
        Public Property DepartmentId As Integer
        Public Property CategoryId As Integer
        Public Property ShiftGroupId As Integer
        Public Property ShiftRosterId As Integer
        Public Property HolidayGroup As Integer
        Public Property DOJ As String = ""
        Public Property DOC As String = ""
        Public Property DOR As String
        Public Property Designation As String = ""
        Public Property EmployementType As String = ""
        Public Property Location As String = ""
        Public Property Gender As String = ""
        Public Property Grade As String = ""
        Public Property Team As String = ""
        Public Property BloodGroup As String = ""
    End Class

    Public Class DeviceLogs
        Public Property DeviceEmpCode As String = ""
        Public Property LogDateInString As String = ""
        Public Property FileName As String = ""
    End Class

    Public Class BioDataBioTemplate
        Public Property Biotype As String = ""
        Public Property BiodataType As String = ""
        Public Property Version As String = ""
        Public Property Valid As Integer = 1
        Public Property BiodataIndex As Integer
        Public Property BiodataTemplate As String = ""
    End Class

End Namespace
