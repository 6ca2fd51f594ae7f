Imports Scheduler

Namespace SyvoNia
Namespace AlvoTra

	''' <summary>This class works in either the Service's memory or the Web Page's.  Alter the <see cref="String"/> tableName in the <see langword="New"/> sub  to use a different table</summary>
	''' <remarks></remarks>
	Class JsonTable
		Inherits Dictionary(Of String, Object)

		''' <summary>
		''' 	Creates as new instance of a <see cref="JsonTable"/> with the name specified.
		''' </summary>
		''' <param name="tblName"> <see cref="String"/> used to specific the name of the table</param>
		''' <remarks></remarks>
		Public Sub New(tblName As String)
			Me.TableName = tblName
		End Sub

		''' <summary>
		''' 	<see cref="String"/> that defines the name of the table
		''' </summary>
		''' <remarks></remarks>
		Public ReadOnly Property TableName As String

		''' <summary>
		''' Dictionary.Add throws on a duplicate key, so this returns True or throws and never
		''' returns False.
		''' </summary>
		Public Overloads Function Add(key As String, value As Object) As Boolean
			MyBase.Add(key, value)
			Return True
		End Function

		''' <summary>
		''' The value argument is ignored; only the key is matched, and False comes back when the
		''' key is absent.
		''' </summary>
		Public Overloads Function Remove(key As String, value As Object) As Boolean
			Return MyBase.Remove(key)
		End Function

		''' <summary>
		'''  Get all values (objects) as a <see cref="IReadOnlyCollection(Of Object)"/>
		''' </summary>
		''' <returns>
		'''  <see cref="IReadOnlyCollection(Of Object)"/>
		''' </returns>
		''' <remarks></remarks>
		Public Shadows Function Values() As IReadOnlyCollection(Of Object)
			' Returns the live collection typed as read-only, so later changes to the table show
			' through it.
			Return MyBase.Values
		End Function

		''' <summary>
		'''  Get all keys, returned as a <see cref="IReadOnlyCollection(Of String)"/>
		''' </summary>
		''' <returns>
		'''  <see cref="IReadOnlyCollection(Of String)"/>
		''' </returns>
		''' <remarks></remarks>
		Public Shadows Function Keys() As IReadOnlyCollection(Of String)
			Return MyBase.Keys
		End Function

		Public Overloads Function Add(items As Tuple(Of Object, Object)()) As Boolean

			' The lock is on the passed array, not on this table. A duplicate key partway through
			' throws and leaves earlier items added.
			SyncLock items
				For Each Item As Tuple(Of Object, Object) In items
					MyBase.Add(Item.Item1, Item.Item2)
				Next
			End SyncLock

			Return True

		End Function

	End Class

End Namespace
End Namespace
