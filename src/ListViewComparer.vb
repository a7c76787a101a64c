''' <summary>
''' Orders ListView items by the text of one column, in the direction fixed at construction. Two
''' values are compared as numbers when both are numeric, otherwise as dates when both parse as
''' dates, otherwise as strings. Descending order swaps the operands instead of negating the result.
''' </summary>
Class ListViewComparer
    Implements IComparer
    Private m_ColumnNumber As Integer
    Private m_SortOrder As SortOrder

    Public Sub New(ByVal column_number As Integer, _
     ByVal sort_order As System.Windows.Forms.SortOrder)

        ' Initialize the column number and sort order.
        m_ColumnNumber = column_number
        m_SortOrder = sort_order
    End Sub

    ' Compare the items in the appropriate column
    ' for objects x and y.
    Public Function Compare(ByVal x As Object, _
     ByVal y As Object) As Integer _
     Implements System.Collections.IComparer.Compare

        Dim item_x As ListViewItem = DirectCast(x, ListViewItem)
        Dim item_y As ListViewItem = DirectCast(y, ListViewItem)

        ' Get the contents of the appropriate columns.
        Dim string_x As String
        ' An item with no subitem at the column index sorts as an empty string instead of
        ' throwing; column 3 on an item with 2 subitems gives "".
        If item_x.SubItems.Count <= m_ColumnNumber Then
            string_x = ""
        Else
            string_x = item_x.SubItems(m_ColumnNumber).Text
        End If
        Dim string_y As String
        If item_y.SubItems.Count <= m_ColumnNumber Then
            string_y = ""
        Else
            string_y = item_y.SubItems(m_ColumnNumber).Text
        End If

        ' Compare them.
        If m_SortOrder = SortOrder.Ascending Then
            ' Both strings must be numeric for a numeric compare: "9" and "10" give 9 before 10
            ' rather than text order, while "12" and "abc" fall through to the date and then the
            ' string test.
            If IsNumeric(string_x) And IsNumeric(string_y) Then
                Dim double_x As Double = CDbl(string_x)
                Dim double_y As Double = CDbl(string_y)
                Return double_x.CompareTo(double_y)
            ElseIf IsDate(string_x) And IsDate(string_y) Then
                Dim date_x As DateTime = DateTime.Parse(string_x)
                Dim date_y As DateTime = DateTime.Parse(string_y)
                Return date_x.CompareTo(date_y)
            Else
                ' String.Compare with two arguments follows the current culture and is
                ' case-sensitive.
                Return String.Compare(string_x, string_y)
            End If
        Else
            If IsNumeric(string_x) And IsNumeric(string_y) Then
                Dim double_x As Double = CDbl(string_x)
                Dim double_y As Double = CDbl(string_y)
                ' With x = 9 and y = 10 this returns 1, so 10 sorts first.
                Return double_y.CompareTo(double_x)
            ElseIf IsDate(string_x) And IsDate(string_y) Then
                Dim date_x As DateTime = DateTime.Parse(string_x)
                Dim date_y As DateTime = DateTime.Parse(string_y)
                Return date_y.CompareTo(date_x)
            Else
                Return String.Compare(string_y, string_x)
            End If
        End If

    End Function

End Class
