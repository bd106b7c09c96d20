Imports Microsoft.VisualBasic

''' <summary>
''' Lists the slave devices attached to one master device. The master's id and short name arrive in
''' the query string. The grid can be rebound, and its rows deleted, through grid events.
''' </summary>
Public Class Manage_ViewSlaveDeviceList
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents MyHeader As header
    Protected WithEvents lbl_DeviceName As System.Web.UI.WebControls.Label
    Protected Column2 As Obout.Grid.Column
    Protected Column1 As Obout.Grid.Column
    Protected Column3 As Obout.Grid.Column
    Protected Column7 As Obout.Grid.Column
    Protected Column8 As Obout.Grid.Column
    Protected Column4 As Obout.Grid.Column
    Protected Column5 As Obout.Grid.Column
    Protected Column10 As Obout.Grid.Column
    Protected Column11 As Obout.Grid.Column
    Protected Column9 As Obout.Grid.Column
    Protected Column13 As Obout.Grid.Column
    Protected Column15 As Obout.Grid.Column
    Protected Column14 As Obout.Grid.Column
    Protected Column6 As Obout.Grid.Column
    Protected Column12 As Obout.Grid.Column
    Protected Column18 As Obout.Grid.Column
    Protected Column16 As Obout.Grid.Column
    Protected Column17 As Obout.Grid.Column
    Protected WithEvents tplAddBtn As Obout.Grid.GridTemplate
    Protected WithEvents LastPing_Template As Obout.Grid.GridTemplate
    Protected WithEvents DeviceStatus_Template As Obout.Grid.GridTemplate
    Protected WithEvents tplDeviceName As Obout.Grid.GridTemplate
    Protected WithEvents grid_Devices As Obout.Grid.Grid
    Protected WithEvents Lbl_InvalidError As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The hidden fields below keep the query string values across postbacks. PopulateDataGrid
    ''' reads the device id from hdn_DeviceId rather than from the query string.
    ''' </summary>
    Protected WithEvents hdn_DeviceSName As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdn_DeviceId As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' DeleteRecord reads the id of the device to delete from this field, not from the grid record
    ''' it is given.
    ''' </summary>
    Protected WithEvents hdn_DeleteDeviceId As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdn_LoginEmpName As System.Web.UI.WebControls.HiddenField
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Session("AuthToken") IsNot Nothing AndAlso Request.Cookies("AuthToken") IsNot Nothing Then
            If Not Session("AuthToken").ToString.Equals(Request.Cookies("AuthToken").Value) Then
                Response.Redirect("~/LogOut.aspx")
            End If
        Else
            Response.Redirect("~/LogOut.aspx")
        End If



        ' With no login user, a script is written that moves the parent window to the start page
        ' instead of redirecting this page itself.
        If Session("LoginUser") Is Nothing Then
            Response.Write("<script type='text/javascript'>window.parent.location.href='../Default.aspx'</script>")
        Else
            If Not Page.IsPostBack Then

                ' ToString throws if DeviceSName or DeviceId is missing from the query string. The
                ' label copy is HTML-encoded, and the hidden copy keeps the raw value.
                lbl_DeviceName.Text = Server.HtmlEncode(Request.QueryString("DeviceSName").ToString())
                hdn_DeviceSName.Value = Request.QueryString("DeviceSName").ToString()
                hdn_DeviceId.Value = Request.QueryString("DeviceId").ToString()
                hdn_LoginEmpName.Value = CType(Session("LoginUser"), eBioServerLibrary.Data.Admin.User).Login

                PopulateDataGrid()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads devices whose MasterId is the current device, sorted by "DeviceSName". It binds them
    ''' to the grid only when the library reports no error.
    ''' </summary>
    Public Sub PopulateDataGrid()

        Dim dv As New DataView
        Dim errorObj As New eBioServerLibrary.Data.Common.ErrorObj
        Dim filterExp As String = ""

        Dim deviceId As Integer = 0
        Integer.TryParse(hdn_DeviceId.Value, deviceId)
        ' For example, hdn_DeviceId "12" gives " MasterId=12". A non-numeric value gives
        ' MasterId=0.
        filterExp = " MasterId=" & deviceId.ToString() & ""

        eBioServerLibrary.Manage.DeviceManagement.GetDeviceDetails(dv, errorObj, "DeviceSName", filterExp)

        If dv.Table IsNot Nothing Then

            ' The library returns upper-case column names, and the grid binds to the mixed-case
            ' names. DataColumnCollection lookups by name fall back to case-insensitive matching,
            ' so repeating a rename below after it has already run still finds the column.
            dv.Table.Columns("LASTPING").ColumnName = "LastPing"
            dv.Table.Columns("DEVICEID").ColumnName = "DeviceId"

            If errorObj.Message = "" Then

                dv.Table.Columns("DEVICEID").ColumnName = "DeviceId"
                dv.Table.Columns("DEVICESNAME").ColumnName = "DeviceSName"
                dv.Table.Columns("SERIALNUMBER").ColumnName = "SerialNumber"
                dv.Table.Columns("LASTPING").ColumnName = "LastPing"
                dv.Table.Columns("TIMEOUT").ColumnName = "TimeOut"

                ' On an error the grid is not rebound, so it keeps whatever it showed before.
                Me.grid_Devices.DataSource = dv
                Me.grid_Devices.DataBind()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Has the standard event-handler signature so it can be attached to a grid event. It reloads
    ''' from the database each time it runs.
    ''' </summary>
    Public Sub RebindGrid(ByVal sender As Object, ByVal e As EventArgs)

        PopulateDataGrid()

    End Sub

    ''' <summary>
    ''' Deletes the slave device whose id is in hdn_DeleteDeviceId. The outcome is reported through
    ''' the record's "Error" field rather than an exception. CInt throws if that field is empty or
    ''' not numeric.
    ''' </summary>
    Public Sub DeleteRecord(ByVal sender As Object, ByVal e As Obout.Grid.GridRecordEventArgs)

        Dim errorObj As New eBioServerLibrary.Data.Common.ErrorObj

        eBioServerLibrary.Manage.DeviceManagement.DeleteSlaveDevice(CInt(hdn_DeleteDeviceId.Value), errorObj)

        If errorObj.Message <> "" Then
            e.Record("Error") = errorObj.Message
        Else
            e.Record("Error") = "Slave device deleted successfully. "
        End If

    End Sub

End Class
