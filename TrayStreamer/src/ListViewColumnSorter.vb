Option Explicit On
Option Strict On
Imports System.Collections
Imports System.Windows.Forms

''' <summary>
''' Implements the manual sorting of items by columns.
''' </summary>
''' <remarks>
''' Provides the comparison needed for the IComparer implementation:
''' numeric when both values parse as numbers, otherwise a case-insensitive text comparison.
''' </remarks>
Public Class ListViewColumnSorter : Implements IComparer

    ''' <summary> Specifies the column to be sorted </summary>
    Private ColumnToSort As Integer

    ''' <summary> Specifies the order in which to sort (i.e. 'Ascending'). </summary>
    Private OrderOfSort As SortOrder

    ''' <summary> Case insensitive comparer object </summary>
    Private ReadOnly ObjectCompare As CaseInsensitiveComparer

    ''' <summary>
    ''' Class constructor.  Initializes various elements
    ''' </summary>
    Public Sub New()
        ColumnToSort = 0
        ' With None, Compare treats every pair as equal, so Order must be set before sorting has
        ' any effect.
        OrderOfSort = SortOrder.None
        ObjectCompare = New CaseInsensitiveComparer()
    End Sub

    ''' <summary>
    ''' This method is inherited from the IComparer interface.  It compares the two objects passed, numerically if both parse as numbers, otherwise using a case-insensitive string compare.
    ''' </summary>
    ''' <param name="x">First object to be compared</param>
    ''' <param name="y">Second object to be compared</param>
    ''' <returns>The result of the comparison. "0" if equal, negative if 'x' is less than 'y' and positive if 'x' is greater than 'y'</returns>
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Try
            ' Return early if no sorting is requested.
            If Me.OrderOfSort = SortOrder.None Then Return 0

            ' Cast the objects to be compared to ListViewItem objects
            Dim itemX As ListViewItem = TryCast(x, ListViewItem)
            Dim itemY As ListViewItem = TryCast(y, ListViewItem)

            ' Return '0' to indicate they are equal
            If itemX Is Nothing OrElse itemY Is Nothing Then Return 0

            ' Get the text of the items in the specified columns
            Dim textX As String = If(Me.ColumnToSort < itemX.SubItems.Count, itemX.SubItems(Me.ColumnToSort).Text, "")
            Dim textY As String = If(Me.ColumnToSort < itemY.SubItems.Count, itemY.SubItems(Me.ColumnToSort).Text, "")

            ' Perform comparison: numeric if both values parse as doubles, otherwise string comparison.
            Dim compareResult As Integer
            Dim numX, numY As Double
            ' Both cells must parse for a numeric comparison; a number against text, or against a
            ' blank, falls back to text. Parsing follows the current culture.
            If Double.TryParse(textX, numX) AndAlso Double.TryParse(textY, numY) Then
                ' "10" against "9" gives a positive result here, whereas text comparison would put
                ' "10" first.
                compareResult = numX.CompareTo(numY)
            Else
                ' Case is ignored, so "abc" and "ABC" compare as equal (0).
                compareResult = Me.ObjectCompare.Compare(textX, textY)
            End If

            ' Return the result of the comparison
            Return If(Me.OrderOfSort = SortOrder.Descending, -compareResult, compareResult)
        Catch ex As Exception
            ' Swallow any unexpected exceptions and return equality
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Gets or sets the number of the column to which to apply the sorting operation (Defaults to '0').
    ''' </summary>
    Public Property SortColumn() As Integer
        Get
            Return Me.ColumnToSort
        End Get
        Set
            ' No range check is made; a column past a row's sub-items compares as empty text.
            Me.ColumnToSort = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the order of sorting to apply (for example, 'Ascending' or 'Descending').
    ''' </summary>
    Public Property Order() As SortOrder
        Get
            Return Me.OrderOfSort
        End Get
        Set
            Me.OrderOfSort = Value
        End Set
    End Property

End Class
