' Keeps an ordered list of Place objects and lets callers reach entries by position or by address.
' Add keeps each address at most once. Address lookups scan the list from the front and take the
' first match, so the string indexer, GetPlaceByAddress and Remove by address all act on the same
' entry.
Imports System.Collections.Generic
Public Class Places
   Private plPlaces As List(Of Place)

   Public ReadOnly Property Count As Integer
      Get
         Return Me.plPlaces.Count
      End Get
   End Property

   Public ReadOnly Property Items As Place()
      Get
         ' ToArray builds a new array, so changing the returned array leaves the collection
         ' unchanged.
         Return Me.plPlaces.ToArray
      End Get
   End Property

   Default Public Property Item(ByVal Index As Integer) As Place
      Get
         Return Me.plPlaces.Item(Index)
      End Get
      Set(ByVal value As Place)
         Me.plPlaces.Item(Index) = value
      End Set
   End Property

   Public Function GetPlaceByAddress(ByVal Address As String) As Place
      ' This is a linear scan. It returns Nothing when no place has the given address.
      Dim v As Place
      For Each v In Me.plPlaces
         If v.Address = Address Then
            Return v
         End If
      Next
      Return Nothing
   End Function

   Default Public Property Item(ByVal Address As String) As Place
      Get
         Return Me.GetPlaceByAddress(Address)
      End Get
      Set(ByVal value As Place)
         ' Setting an unknown address does nothing. A match is replaced at its existing position,
         ' so the order is kept.
         Dim p As Place
         p = Me.GetPlaceByAddress(Address)
         If p IsNot Nothing Then
            Me.plPlaces.Item(Me.plPlaces.IndexOf(p)) = value
         End If
      End Set
   End Property

   Public Sub Add(ByVal NewPlace As Place)
      Dim v As Place

      'ADD THE NEW PLACE ONLY IF NO PLACE WITH THE SAME ADDRESS EXISTS.

      For Each v In Me.plPlaces
         ' Only addresses are compared. A second place with a known address is silently dropped,
         ' and the existing entry is not replaced.
         If v.Address = NewPlace.Address Then Exit Sub
      Next
      Me.plPlaces.Add(NewPlace)
   End Sub

   Sub New()
      Me.plPlaces = New List(Of Place)
   End Sub

   Public Sub Clear()
      Me.plPlaces.Clear()
   End Sub

   Public Sub Remove(ByVal Index As Integer)
      ' An index at or beyond Count is ignored instead of raising an error.
      If Index < Me.plPlaces.Count Then
         Me.plPlaces.RemoveAt(Index)
      End If
   End Sub

   Public Sub Remove(ByVal Address As String)
      Dim p As Place
      p = Me.GetPlaceByAddress(Address)
      Me.plPlaces.Remove(p)
   End Sub
End Class
