Option Explicit On
Option Strict On

Imports System.Windows.Forms

Public Class CListViewColumn
    Public ColumnName As String
    Public ColumnWidth As Integer
    Public FieldName As String
    Public PrimaryKey As String = "id"
    Public IsListViewName As Boolean
    Public FieldType As Type
    Public TextAlignment As HorizontalAlignment = HorizontalAlignment.Left
    Public Format As String

    ' constructor for ListView columns.
    Public Sub New(ByVal colName As String, ByVal colWidth As Integer)
        ColumnName = colName
        ColumnWidth = colWidth
    End Sub

    ' constructor for Combobox of ComboboxColumns.
    ' Unfortunately the custom column constructor has to be the same
    ' as the datagridcolumn constructor but with reverse aligned optionals
    ' to the datagridycolumn.
    Public Sub New(ByVal colName As String, ByVal fieldName As String, ByVal isLVWName As Boolean, ByVal colWidth As Integer, Optional ByVal id As String = "id", Optional ByVal fieldType As Type = Nothing, Optional ByVal Format As String = "")
        ColumnWidth = colWidth
        ColumnName = colName
        Me.FieldName = fieldName
        Me.IsListViewName = isLVWName
        Me.PrimaryKey = id
        If fieldType Is Nothing Then
            Me.FieldType = GetType(String)
        Else
            Me.FieldType = fieldType
        End If
        Me.Format = Format
    End Sub

    ' constructor for Datagrid Columns.
    ' The combox column has to have this constructor signature
    ' Unfortunately the custom column constructor has to be the same
    ' as the datagridcolumn constructor but with reverse options to the 
    ' datagridycolumn.
    Public Sub New(ByVal colName As String, ByVal fieldName As String, ByVal id As String, ByVal colWidth As Integer, Optional ByVal fieldType As Type = Nothing, Optional ByVal Format As String = "")
        ColumnWidth = colWidth
        ColumnName = colName
        Me.FieldName = fieldName
        Me.PrimaryKey = id
        If fieldType Is Nothing Then
            Me.FieldType = GetType(String)
        Else
            Me.FieldType = fieldType
        End If
        Me.Format = Format
    End Sub
End Class
