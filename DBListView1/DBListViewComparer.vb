' Compares two ListViewItems by the text of one subitem column: numerically when both values are
' numeric, as dates when both parse as dates, and otherwise as strings. The result is reversed for
' any order other than Ascending.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Windows.Forms

Public Class DBListViewComparer
    Implements IComparer

    Private m_ColumnNumber As Integer
    Private m_SortOrder As SortOrder


    Public Sub New(ByVal column_number As Integer, ByVal sort_order As SortOrder)
        Me.m_ColumnNumber = column_number
        Me.m_SortOrder = sort_order
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim item_x As ListViewItem = x
        Dim item_y As ListViewItem = y

        Dim string_x As String
        ' Items with too few subitems compare as empty text.
        If item_x.SubItems.Count > Me.m_ColumnNumber Then
            string_x = item_x.SubItems(Me.m_ColumnNumber).Text
        Else
            string_x = ""
        End If

        Dim string_y As String
        If item_y.SubItems.Count > Me.m_ColumnNumber Then
            string_y = item_y.SubItems(Me.m_ColumnNumber).Text
        Else
            string_y = ""
        End If

        ' Any SortOrder other than Ascending, None included, sorts in reverse by swapping the
        ' operands.
        If Me.m_SortOrder = SortOrder.Ascending Then
            ' The numeric test comes before the date test, and a mixed pair such as a number
            ' against text falls through to string comparison.
            If IsNumeric(string_x) And IsNumeric(string_y) Then
                Return CDbl(string_x).CompareTo(CDbl(string_y))
            ElseIf IsDate(string_x) And IsDate(string_y) Then
                Return Date.Parse(string_x).CompareTo(Date.Parse(string_y))
            End If
            Return String.Compare(string_x, string_y)
        Else
            If IsNumeric(string_x) And IsNumeric(string_y) Then
                Return CDbl(string_y).CompareTo(CDbl(string_x))
            ElseIf IsDate(string_x) And IsDate(string_y) Then
                Return Date.Parse(string_y).CompareTo(Date.Parse(string_x))
            End If
            Return String.Compare(string_y, string_x)
        End If
    End Function
End Class
