Option Explicit On 


Imports System.Runtime.InteropServices


Namespace SyvoNia
<ComVisibleAttribute(True)> _
Public Class QueryString


    ''' <summary>
    ''' Holds items under their keys, with 1-based positions.
    ''' </summary>
    Private items As Collection = Nothing

    ''' <summary>
    ''' Holds each added key, in add order.
    ''' </summary>
    Private keys As Collection = Nothing

    Public LastError As Short


    Public Sub remove(ByRef index As Object)
        ' Errors are ignored, so an unknown key or position leaves the collection unchanged.
        On Error Resume Next

        items.remove(index)

    End Sub


    ''' <summary>
    ''' Accepts a key or a 1-based position. A missing entry returns Nothing and stores the error
    ''' number in LastError.
    ''' </summary>
    Default Public Property Item(ByVal index As Object) As Object
        Get

            Try
                Item = items(index)

            Catch e As Exception
                LastError = CShort(Err.Number)

                Item = Nothing

            End Try


        End Get
        Set(ByVal Value As Object)

        End Set
    End Property


    Function count() As Short

        ' CShort throws above 32767 items.
        count = CShort(items.Count)

    End Function


    Public Sub Add(ByRef Item As Object, ByRef key As String)

        On Error Resume Next

        ' Errors are ignored; a duplicate key leaves the existing item in place.
        items.Add(key:=key, Item:=Item)

        keys.Add(Item:=key)

    End Sub


    Public Sub New()

        items = New Collection

        ' However, here's a problem: variables can be added, but they can never be

        ' deleted since an object has no idea that it has "lost" an element of the

        ' array. Therefore, give each variable a key, stored in the "keys"

        ' collection. This looks clunky, but the alternative is to implement

        ' "variables" as a Dim array, causing major ugliness any time a

        ' Redim is required.

        keys = New Collection

    End Sub

End Class
End Namespace
