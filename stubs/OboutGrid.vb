' Stand-in for the obout Grid: a plain HTML table with a tick box per row, paging links, and a small
' script object named after the grid's ClientID (insert, update, remove, refresh, page) that fills
' hidden fields and posts the form. Bound rows are kept in ViewState across postbacks. Posted fields:
' {UniqueID}$sel (ticked row indexes), $command (insert|update|delete|rebind), $record (the record as
' URL-encoded key=value&...), $page (page index). Insert, update and delete are followed by Rebind.
' Also here: Flyout and EasyMenu (plain containers) and Combobox (a text input offering its options).
Imports System.Web.UI.WebControls

Namespace Obout.Grid

    Public Delegate Sub GridRecordEventHandler(ByVal sender As Object, ByVal e As GridRecordEventArgs)
    Public Delegate Sub GridRowEventHandler(ByVal sender As Object, ByVal e As GridRowEventArgs)

    Public Class Column
        Public Property DataField As String = ""
        Public Property HeaderText As String = ""
        Public Property Visible As Boolean = True
        Public Property TemplateId As String = ""
    End Class

    ''' <summary>The naming container a template is bound in: Value is the cell's text, DataItem the row's values.</summary>
    Public Class GridTemplateContainer
        Inherits Control
        Implements INamingContainer
        Public Property Value As String = ""
        Public Property DataItem As Hashtable
        Public Property RecordIndex As Integer
    End Class

    <ParseChildren(True), PersistChildren(False)>
    Public Class GridTemplate
        Inherits Control
        <PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(GetType(GridTemplateContainer))>
        Public Property Template As ITemplate
    End Class

    Public Class GridRow
        Public ReadOnly Property Cells As New List(Of TableCell)
        Public Property DataItem As Hashtable
        Public Property RowIndex As Integer
    End Class

    Public Class GridRecordEventArgs
        Inherits EventArgs
        Public Property Record As New Hashtable
    End Class

    Public Class GridRowEventArgs
        Inherits EventArgs
        Public Property Row As GridRow
    End Class

    <ParseChildren(True), PersistChildren(False)>
    Public Class Grid
        Inherits WebControl
        Implements IPostBackEventHandler, INamingContainer

        Private mSelected As ArrayList
        Private mSelectedRead As Boolean
        Private mTicks As New List(Of Integer)
        Private mTicksRead As Boolean
        Private mError As String = ""

        Public Property DataSource As Object
        Public Property PageSize As Integer
            Get
                Return If(ViewState("PageSize") Is Nothing, 10, CInt(ViewState("PageSize")))
            End Get
            Set(ByVal value As Integer)
                ViewState("PageSize") = value
            End Set
        End Property
        Public Property CurrentPageIndex As Integer
            Get
                Return If(ViewState("Page") Is Nothing, 0, CInt(ViewState("Page")))
            End Get
            Set(ByVal value As Integer)
                ViewState("Page") = value
            End Set
        End Property
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Columns As New List(Of Column)
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Templates As New List(Of GridTemplate)
        Public ReadOnly Property Rows As New List(Of GridRow)
        Public Event RowDataBound As GridRowEventHandler
        Public Event InsertCommand As GridRecordEventHandler
        Public Event UpdateCommand As GridRecordEventHandler
        Public Event DeleteCommand As GridRecordEventHandler
        Public Event Rebind As EventHandler

        ''' <summary>The ticked rows as Hashtables keyed by the columns' DataField; Nothing clears the ticks.</summary>
        Public Property SelectedRecords As ArrayList
            Get
                If Not mSelectedRead Then
                    mSelectedRead = True
                    mSelected = New ArrayList
                    For Each i In Ticks()
                        Dim ht As New Hashtable(StringComparer.OrdinalIgnoreCase)
                        For Each c In Columns
                            If c.DataField <> "" Then ht(c.DataField) = Rows(i).DataItem(c.DataField)
                        Next
                        mSelected.Add(ht)
                    Next
                End If
                Return mSelected
            End Get
            Set(ByVal value As ArrayList)
                mSelected = value
                mSelectedRead = True
                mTicksRead = True
                mTicks.Clear()
            End Set
        End Property

        Private Function Ticks() As List(Of Integer)
            If Not mTicksRead AndAlso Page IsNot Nothing AndAlso Page.IsPostBack Then
                For Each s In If(Page.Request.Form.GetValues(UniqueID & "$sel"), New String() {})
                    Dim i As Integer
                    If Integer.TryParse(s, i) AndAlso i >= 0 AndAlso i < Rows.Count AndAlso Not mTicks.Contains(i) Then mTicks.Add(i)
                Next
            End If
            mTicksRead = True
            Return mTicks
        End Function

        Public Overrides Sub DataBind()
            SelectedRecords = SelectedRecords ' keeps what was ticked before the rows change, clears the ticks
            Rows.Clear()
            Dim view As DataView = If(TypeOf DataSource Is DataTable, CType(DataSource, DataTable).DefaultView, CType(DataSource, DataView))
            If view IsNot Nothing Then
                For Each drv As DataRowView In view
                    Dim row As New GridRow With {.DataItem = New Hashtable(StringComparer.OrdinalIgnoreCase), .RowIndex = Rows.Count}
                    For Each dc As DataColumn In view.Table.Columns
                        row.DataItem(dc.ColumnName) = Convert.ToString(drv(dc.ColumnName))
                    Next
                    For Each c In Columns
                        row.Cells.Add(New TableCell With {.Text = If(c.DataField = "", "", Convert.ToString(row.DataItem(c.DataField)))})
                    Next
                    RaiseEvent RowDataBound(Me, New GridRowEventArgs With {.Row = row})
                    Rows.Add(row)
                Next
            End If
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim data As New ArrayList
            For Each r In Rows
                Dim cells As New ArrayList
                For Each c In r.Cells
                    cells.Add(c.Text)
                Next
                data.Add(New Pair(New Hashtable(r.DataItem), cells))
            Next
            Return New Pair(MyBase.SaveViewState(), data)
        End Function

        Protected Overrides Sub LoadViewState(ByVal state As Object)
            Dim p = CType(state, Pair)
            MyBase.LoadViewState(p.First)
            Rows.Clear()
            For Each item As Pair In CType(p.Second, ArrayList)
                Dim row As New GridRow With {.DataItem = New Hashtable(CType(item.First, Hashtable), StringComparer.OrdinalIgnoreCase), .RowIndex = Rows.Count}
                For Each t As String In CType(item.Second, ArrayList)
                    row.Cells.Add(New TableCell With {.Text = t})
                Next
                Rows.Add(row)
            Next
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            If Not Page.IsPostBack Then Return
            Dim form = Page.Request.Form
            Ticks()
            Dim pg As Integer
            If Integer.TryParse(form(UniqueID & "$page"), pg) Then CurrentPageIndex = pg
            If Not String.IsNullOrEmpty(form(UniqueID & "$command")) Then Page.RegisterRequiresRaiseEvent(Me)
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim form = Page.Request.Form
            Dim args As New GridRecordEventArgs With {.Record = New Hashtable(StringComparer.OrdinalIgnoreCase)}
            Dim posted = HttpUtility.ParseQueryString(If(form(UniqueID & "$record"), ""))
            For Each k As String In posted.Keys
                If k IsNot Nothing Then args.Record(k) = posted(k)
            Next
            Select Case form(UniqueID & "$command")
                Case "insert" : RaiseEvent InsertCommand(Me, args)
                Case "update" : RaiseEvent UpdateCommand(Me, args)
                Case "delete" : RaiseEvent DeleteCommand(Me, args)
                Case "rebind"
                Case Else : Return
            End Select
            mError = Convert.ToString(args.Record("Error"))
            RaiseEvent Rebind(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Controls.Clear()
            If PageSize > 0 AndAlso CurrentPageIndex * PageSize >= Rows.Count Then CurrentPageIndex = 0
            For Each r In PageRows()
                For j = 0 To Columns.Count - 1
                    Dim tpl = Templates.FirstOrDefault(Function(t) t.ID = Columns(j).TemplateId AndAlso Columns(j).TemplateId <> "")
                    If Columns(j).Visible AndAlso tpl IsNot Nothing AndAlso tpl.Template IsNot Nothing Then
                        Dim cont As New GridTemplateContainer With {.ID = "r" & r.RowIndex & "c" & j, .Value = r.Cells(j).Text, .DataItem = r.DataItem, .RecordIndex = r.RowIndex}
                        tpl.Template.InstantiateIn(cont)
                        Controls.Add(cont)
                        cont.DataBind()
                    End If
                Next
            Next
        End Sub

        Private Function PageRows() As IEnumerable(Of GridRow)
            If PageSize <= 0 Then Return Rows
            Return Rows.Skip(CurrentPageIndex * PageSize).Take(PageSize)
        End Function

        Protected Overrides Sub Render(ByVal w As HtmlTextWriter)
            Dim id = ClientID, u = UniqueID
            w.Write("<div id=""" & id & "_error"" class=""grid_error"">" & HttpUtility.HtmlEncode(mError) & "</div>")
            For Each f In {"command", "record", "page"}
                w.Write("<input type=""hidden"" name=""" & u & "$" & f & """ id=""" & id & "_" & f & """ value="""" />")
            Next
            w.Write("<table id=""" & id & """ class=""grid""><tr><th></th>")
            For Each c In Columns
                If c.Visible Then w.Write("<th>" & HttpUtility.HtmlEncode(c.HeaderText) & "</th>")
            Next
            w.Write("</tr>")
            For Each r In PageRows()
                w.Write("<tr><td><input type=""checkbox"" name=""" & u & "$sel"" value=""" & r.RowIndex & """" & If(Ticks().Contains(r.RowIndex), " checked=""checked""", "") & " /></td>")
                For j = 0 To Columns.Count - 1
                    If Not Columns(j).Visible Then Continue For
                    w.Write("<td>")
                    Dim cont = FindControl("r" & r.RowIndex & "c" & j)
                    If cont IsNot Nothing Then cont.RenderControl(w) Else w.Write(HttpUtility.HtmlEncode(r.Cells(j).Text))
                    w.Write("</td>")
                Next
                w.Write("</tr>")
            Next
            w.Write("</table>")
            If PageSize > 0 AndAlso Rows.Count > PageSize Then
                w.Write("<div class=""pager"">")
                For p = 0 To (Rows.Count - 1) \ PageSize
                    w.Write(If(p = CurrentPageIndex, " <b>" & (p + 1) & "</b>", " <a href=""javascript:" & id & ".page(" & p & ")"">" & (p + 1) & "</a>"))
                Next
                w.Write("</div>")
            End If
            w.Write("<script type=""text/javascript"">var " & id & "=(function(){function f(n){return document.getElementById('" & id & "_'+n);}" &
                "function post(c,r){var s=[];for(var k in r||{})s.push(encodeURIComponent(k)+'='+encodeURIComponent(r[k]==null?'':r[k]));" &
                "f('command').value=c;f('record').value=s.join('&');f('command').form.submit();}" &
                "return{insert:function(r){post('insert',r);},update:function(r){post('update',r);},remove:function(r){post('delete',r);}," &
                "refresh:function(){post('rebind',{});},page:function(p){f('page').value=p;f('page').form.submit();}};})();</script>")
        End Sub

    End Class

End Namespace

Namespace OboutInc.Flyout2
    ''' <summary>A plain block container for what the page places inside it.</summary>
    <ParseChildren(False), PersistChildren(True)>
    Public Class Flyout
        Inherits WebControl
        ''' <summary>
        ''' This stub's Flyout renders its children as a plain div that is always in place and
        ''' ignores attachment and open events; the obout Flyout instead floats beside the element
        ''' it is attached to and opens on a mouse or click event.
        ''' </summary>
        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub
    End Class
End Namespace

Namespace OboutInc.EasyMenu_Pro
    ''' <summary>The menu is a plain block of its items; each item holds the page's own links.</summary>
    <ParseChildren(False), PersistChildren(True)>
    Public Class EasyMenu
        Inherits WebControl
        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub
    End Class
    <ParseChildren(False), PersistChildren(True)>
    Public Class MenuItem
        Inherits WebControl
    End Class
    Public Class MenuSeparator
        Inherits WebControl
        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.Write(" | ")
        End Sub
    End Class
End Namespace

Namespace OboutInc.Combobox
    Public Class [Option]
        Public Property Text As String = ""
    End Class
    ''' <summary>An editable list: a text input offering the options; the typed or chosen text is posted under UniqueID.</summary>
    <ParseChildren(True, "Options")>
    Public Class Combobox
        Inherits WebControl
        <PersistenceMode(PersistenceMode.InnerDefaultProperty)>
        Public ReadOnly Property Options As New List(Of [Option])
        ''' <summary>
        ''' This stub's Combobox renders a browser text input with a datalist and no script, so
        ''' matching and dropdown look are left to the browser; the obout Combobox draws its own
        ''' script-driven list.
        ''' </summary>
        Protected Overrides Sub Render(ByVal w As HtmlTextWriter)
            w.Write("<input type=""text"" name=""" & UniqueID & """ id=""" & ClientID & """ list=""" & ClientID & "_list"" /><datalist id=""" & ClientID & "_list"">")
            For Each o In Options
                w.Write("<option value=""" & HttpUtility.HtmlAttributeEncode(o.Text) & """></option>")
            Next
            w.Write("</datalist>")
        End Sub
    End Class
End Namespace
