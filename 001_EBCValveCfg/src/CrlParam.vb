''' <summary>
''' Keeps a list of parameter objects and shows them in an editable grid. SearchParam, ValueParam
''' and ValueParamSet find a parameter by exact name, and the first match wins. Values set through
''' ValueParamSet change the shared object and repaint the grid.
''' </summary>
Public Class CrlParam
    Inherits UserControl

    Private ReadOnly ParList As New List(Of ClsHwCom.Parameter)
    Friend Grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}

    Public Sub New()
        Me.Controls.Add(Grid)
    End Sub

    Public Sub ListClear()
        ParList.Clear()
        ' Unbinding with the clear keeps the grid from showing objects that are no longer in the
        ' list.
        Grid.DataSource = Nothing
    End Sub

    'shows the same parameter objects, so edits in the grid change them
    Public Sub ListAddPar(ByVal com As ClsHwCom, ByVal list As ClsHwCom.Parameter())
        ' Appends to the list, so callers use ListClear first to replace it; with duplicate names
        ' only the first can be reached by name.
        ParList.AddRange(list)
        Grid.DataSource = Nothing
        Grid.DataSource = ParList.ToArray()
        ' Renames the column bound to Store to "Area", the word the files use; the check covers a
        ' grid with no such column.
        If Grid.Columns.Contains("Store") Then Grid.Columns("Store").HeaderText = "Area"
    End Sub

    Public Function SearchParam(ByVal name As String) As ClsHwCom.Parameter
        ' The match is exact and case-sensitive, and Nothing comes back when there is none.
        Return ParList.Find(Function(p) p.Name = name)
    End Function

    Public Function ValueParam(ByVal name As String) As Object
        Dim par As ClsHwCom.Parameter = SearchParam(name)
        ' Nothing rather than 0, so a caller can tell a missing name from a zero value.
        If par Is Nothing Then Return Nothing
        Return par.Value
    End Function

    Public Function ValueParamSet(ByVal name As String, ByVal obj As Object) As SendEventArgsClsSrv.enResult
        Dim par As ClsHwCom.Parameter = SearchParam(name)
        Dim value As Double
        ' The object becomes invariant text and is parsed back, so the Double 1.5 and the string
        ' "1.5" both work, while "1,5" fails because Float does not allow thousands separators.
        If par Is Nothing OrElse Not Double.TryParse(Convert.ToString(obj, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Return SendEventArgsClsSrv.enResult.NOTOK
        End If
        par.Value = value
        Grid.Refresh()
        Return SendEventArgsClsSrv.enResult.OK
    End Function
End Class
