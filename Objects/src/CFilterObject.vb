' Builds one row of a filter editor: a field picker, a comparison operator, a value box, a joining
' operator and a remove button, with the field list read from a report's definition. The owner
' lays out these public controls and handles the three events. AddNewFilter and RemoveFilter carry
' the row's Index, which the owner must keep current, so it knows which row asked to add a row
' after it or to be removed.
Imports System.Windows.Forms
Public Class CFilterObject
    Public WithEvents cmbFields As New ComboBox
    Public WithEvents cmbOperations As New ComboBox
    Public WithEvents txtFilter As New TextBox
    Public WithEvents cmbJoiningOperator As New ComboBox
    Public WithEvents butRemove As New Button

    Public Event SelectedIndexChanged()
    Public Event AddNewFilter(ByVal index As Integer)
    Public Event RemoveFilter(ByVal index As Integer)

    ''' <summary>
    ''' myReport is late-bound and must expose ReportDefinition.Sections, each with Kind and
    ''' ReportObjects, or the constructor fails.
    ''' </summary>
    Public Sub New(ByVal myReport)
        cmbOperations.DropDownStyle = ComboBoxStyle.DropDownList
        Dim tmpArray As New ArrayList
        tmpArray.Add(New Singletons.CListControlMember("Equals", "="))
        tmpArray.Add(New Singletons.CListControlMember("Greater than", ">"))
        tmpArray.Add(New Singletons.CListControlMember("Greater than or equal to", ">="))
        tmpArray.Add(New Singletons.CListControlMember("Less than", "<"))
        tmpArray.Add(New Singletons.CListControlMember("Less than or equal to", "<="))
        tmpArray.Add(New Singletons.CListControlMember("Does not equal", "<>"))

        cmbOperations.DataSource = tmpArray
        cmbOperations.DisplayMember = "DisplayName"
        cmbOperations.ValueMember = "Value"

        ' Passing True puts "Done" first, so a new row starts on the item that does not ask for
        ' another row.
        cmbJoiningOperator.DataSource = JoiningOperatorsDataSource(True)
        cmbJoiningOperator.DisplayMember = "DisplayName"
        cmbJoiningOperator.ValueMember = "Value"
        cmbJoiningOperator.DropDownStyle = ComboBoxStyle.DropDownList

        cmbFields.DataSource = BindDropDownListToFieldsDataSource(myReport)
        cmbFields.DropDownStyle = ComboBoxStyle.DropDownList
        cmbFields.DisplayMember = "DisplayName"
        cmbFields.ValueMember = "Value"

        butRemove.Text = "Remove"
    End Sub

    ''' <summary>
    ''' Set by the owner; the constructor leaves it at zero.
    ''' </summary>
    Private _Index As Integer
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal Value As Integer)
            _Index = Value
        End Set
    End Property

    ''' <summary>
    ''' Field names are the texts of TextObjects in PageHeader sections, in order. Formula names
    ''' come from Detail sections by position, so the j-th header text is paired with the j-th
    ''' detail object. With headers "Name" and "Qty", detail object 0 supplies Name's value and
    ''' object 1 supplies Qty's.
    ''' </summary>
    Shared Function BindDropDownListToFieldsDataSource(ByVal myReport As Object, Optional ByVal sorted As Boolean = False) As ArrayList
        Dim ListControlMemberArray As New ArrayList
        For i As Integer = 0 To myReport.ReportDefinition.Sections.Count - 1
            If myReport.ReportDefinition.Sections(i).Kind.ToString = "PageHeader" Then
                For j As Integer = 0 To myReport.ReportDefinition.Sections(i).ReportObjects.Count - 1
                    If myReport.ReportDefinition.Sections(i).ReportObjects(j).Kind.ToString = "TextObject" Then
                        ListControlMemberArray.Add(New Singletons.CListControlMember(myReport.ReportDefinition.Sections(i).ReportObjects(j).Text))
                    End If
                Next
            End If
            If myReport.ReportDefinition.Sections.Item(i).Kind.ToString = "Detail" Then
                For j As Integer = 0 To ListControlMemberArray.Count - 1
                    ' Errors are swallowed when a detail section has fewer objects than there are
                    ' labels or an object lacks a formula data source, so those entries keep their
                    ' constructor value.
                    Try
                        CType(ListControlMemberArray.Item(j), Singletons.CListControlMember).Value = myReport.ReportDefinition.Sections(i).ReportObjects(j).DataSource.FormulaName
                    Catch ex As Exception
                    End Try
                Next
            End If
        Next
        ' Sorting runs after pairing, so the positional match is not disturbed; a
        ' CListControlMember instance serves as the comparer.
        If sorted Then
            ListControlMemberArray.Sort(New Singletons.CListControlMember())
        End If
        Return ListControlMemberArray
    End Function

    ''' <summary>
    ''' Operator values are padded with spaces so they can be joined directly between conditions;
    ''' "----" marks "Done".
    ''' </summary>
    Shared Function JoiningOperatorsDataSource(ByVal includeDone As Boolean, Optional ByVal sorted As Boolean = False) As ArrayList
        Dim _JoiningOperators As New ArrayList
        _JoiningOperators = New ArrayList
        If includeDone Then _JoiningOperators.Add(New Singletons.CListControlMember("Done", "----"))
        _JoiningOperators.Add(New Singletons.CListControlMember("AND", " and "))
        _JoiningOperators.Add(New Singletons.CListControlMember("OR", " or "))
        _JoiningOperators.Add(New Singletons.CListControlMember("NOT", " not "))
        If sorted Then _JoiningOperators.Sort(New Singletons.CListControlMember())
        Return _JoiningOperators
    End Function

    Private Sub cmbJoiningOperator_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbJoiningOperator.SelectedIndexChanged
        ' Any item other than the "----" sentinel raises AddNewFilter, so switching between AND,
        ' OR and NOT raises it again each time.
        If cmbJoiningOperator.SelectedValue <> "----" Then
            RaiseEvent AddNewFilter(_Index)
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both combos and passes no index, so listeners cannot tell which row
    ''' changed.
    ''' </summary>
    Private Sub subSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFields.SelectedIndexChanged, cmbOperations.SelectedIndexChanged
        RaiseEvent SelectedIndexChanged()
    End Sub

    Private Sub butRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butRemove.Click
        RaiseEvent RemoveFilter(_Index)
    End Sub

End Class
