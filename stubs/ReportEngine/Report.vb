' Stand-in for the report engine the programs print with (served by no registry): a report laid
' out in sections of labels and fields. It holds only what 008's report filter reads late-bound:
' the definition's sections, each section's kind and report objects, and each object's kind, text
' and data-source formula name. It prints nothing.

''' <summary>A report: its definition lists the sections from top to bottom.</summary>
Public Class Report
    Public ReadOnly Property ReportDefinition As New ReportDefinition
End Class

Public Class ReportDefinition
    Public ReadOnly Property Sections As New List(Of Section)
End Class

Public Enum SectionKind
    ReportHeader
    PageHeader
    Detail
    PageFooter
    ReportFooter
End Enum

Public Class Section
    Public Sub New(ByVal kind As SectionKind, ByVal ParamArray reportObjects() As ReportObject)
        Me.Kind = kind
        Me.ReportObjects.AddRange(reportObjects)
    End Sub

    Public ReadOnly Property Kind As SectionKind
    Public ReadOnly Property ReportObjects As New List(Of ReportObject)
End Class

Public Enum ReportObjectKind
    TextObject
    FieldObject
End Enum

''' <summary>A label (TextObject: fixed text) or a field (FieldObject: the formula name of its data).</summary>
Public Class ReportObject
    Public Sub New(ByVal kind As ReportObjectKind, ByVal text As String)
        Me.Kind = kind
        If kind = ReportObjectKind.TextObject Then
            Me.Text = text
        Else
            Me.DataSource = New FieldDefinition(text)
        End If
    End Sub

    Public ReadOnly Property Kind As ReportObjectKind
    Public ReadOnly Property Text As String
    ''' <summary>Nothing for a label.</summary>
    Public ReadOnly Property DataSource As FieldDefinition
End Class

''' <summary>Where a field's data comes from, named as the report's selection formula names it, e.g. {readers.readername}.</summary>
Public Class FieldDefinition
    Public Sub New(ByVal formulaName As String)
        Me.FormulaName = formulaName
    End Sub

    Public ReadOnly Property FormulaName As String
End Class
