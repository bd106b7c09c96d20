' Stand-in for the obout Grid (compile-level; filled in by the terminals issue).
Imports System.Web.UI.WebControls

Namespace Obout.Grid

    Public Class Column
        Public Property DataField As String = ""
        Public Property HeaderText As String = ""
        Public Property Visible As Boolean = True
        Public Property TemplateId As String = ""
    End Class

    Public Class GridTemplate
        Inherits Control
    End Class

    Public Class GridRow
        Public ReadOnly Property Cells As New List(Of TableCell)
    End Class

    Public Class GridRecordEventArgs
        Inherits EventArgs
        Public Property Record As New Hashtable
    End Class

    Public Class GridRowEventArgs
        Inherits EventArgs
        Public Property Row As GridRow
    End Class

    Public Class Grid
        Inherits WebControl

        Public Property DataSource As Object
        Public Property PageSize As Integer = 10
        Public Property CurrentPageIndex As Integer
        Public ReadOnly Property Columns As New List(Of Column)
        Public ReadOnly Property Rows As New List(Of GridRow)
        Public Property SelectedRecords As ArrayList
        Public Event RowDataBound As EventHandler(Of GridRowEventArgs)

    End Class

End Namespace

Namespace OboutInc.Flyout2
    <ParseChildren(False), PersistChildren(True)>
    Public Class Flyout
        Inherits WebControl
    End Class
End Namespace

Namespace OboutInc.EasyMenu_Pro
    <ParseChildren(False), PersistChildren(True)>
    Public Class EasyMenu
        Inherits WebControl
    End Class
    <ParseChildren(False), PersistChildren(True)>
    Public Class MenuItem
        Inherits WebControl
    End Class
    Public Class MenuSeparator
        Inherits WebControl
    End Class
End Namespace

Namespace OboutInc.Combobox
    Public Class [Option]
        Public Property Text As String = ""
    End Class
    Public Class Combobox
        Inherits WebControl
        Public ReadOnly Property Options As New List(Of [Option])
    End Class
End Namespace
