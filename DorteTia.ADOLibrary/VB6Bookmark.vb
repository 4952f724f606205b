Imports VB6Lib = DorteTia.VB6Library

Imports DorteTia.VB6Library.VB6VariantMethods

''' <summary>
''' ****************************************************************************************************
''' Bookmark class
''' ****************************************************************************************************
''' </summary>
Public Class VB6Bookmark
	Implements IComparable

	Sub New(ByVal dvr As DataRow)
		' A weak reference keeps the bookmark from holding the row alive; once the row is
		' collected, DataRow returns Nothing.
		wr = New WeakReference(dvr)
	End Sub

	' the underlying data row
	Public ReadOnly Property DataRow() As DataRow
		Get
			If wr IsNot Nothing Then
				Return TryCast(wr.Target, DataRow)
			End If
			Return Nothing
		End Get
	End Property

	' to allow correct comparison with other bookmarks
	Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
		Return CompareTo(obj) = 0
	End Function

	' to allow correct comparison with other bookmarks
	Public Function CompareTo(ByVal other As Object) As Integer Implements System.IComparable.CompareTo
		Dim dv1 As DataRow = DataRow, dv2 As DataRow

		' cast to a compatible type
		other = VB6Lib.VB6VariantMethods.GetVB6VariantValue(other)
		dv2 = Nothing
		' Anything that is not a bookmark is compared like a bookmark whose row is gone.
		If other IsNot Nothing AndAlso TypeOf other Is VB6Bookmark Then
			dv2 = DirectCast(other, VB6Bookmark).DataRow
		End If

		' Two bookmarks whose rows are both gone compare equal, and a missing row sorts first.
		If dv1 Is dv2 Then
			Return 0
		ElseIf dv1 Is Nothing Then
			Return -1
		ElseIf dv2 Is Nothing Then
			Return 1
		Else
			' Rows are ordered by hash code only, which gives a stable order but says nothing
			' of row position.
			Return dv1.GetHashCode().CompareTo(dv2.GetHashCode())
		End If
	End Function

	' comparison operator
	Public Shared Operator =(ByVal bm1 As VB6Bookmark, ByVal bm2 As VB6Bookmark) As Boolean
		' Nothing on the left compares as a bookmark whose row is gone.
		If bm1 Is Nothing Then Return bm2 Is Nothing OrElse bm2.CompareTo(Nothing) = 0
		Return bm1.CompareTo(bm2) = 0
	End Operator

	' comparison operator
	Public Shared Operator <>(ByVal bm1 As VB6Bookmark, ByVal bm2 As VB6Bookmark) As Boolean
		Return (bm1 = bm2) = False
	End Operator

	Private wr As WeakReference

End Class
