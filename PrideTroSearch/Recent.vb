' Keeps a most-recently-opened list of document addresses that is stored as one pipe-separated
' string. Load splits that string into the list, and toString joins it back. Add moves an address
' to the front. The indexer wraps each entry in a RecentItem bound to the engine and to this
' collection, so opening an item that returns NotFound removes it from the list. Result is a plain
' record of a search outcome and has a copy constructor.
Imports System.Collections.Generic

Public Class RecentItem

   Private se As PlacerEngine, recentCollection As Recent, strSearchDocument As String

   Public ReadOnly Property Address As String
      Get
         Return Me.strSearchDocument
      End Get
   End Property

   Public Sub New(Parent As PlacerEngine, ParentCollection As Recent, SearchDocument As String)
      Me.se = Parent
      Me.recentCollection = ParentCollection
      Me.strSearchDocument = SearchDocument
   End Sub

   Public Function Open() As OpenState
      ' Opens the stored address with the container type the engine returns for "Windows".
      Dim os As OpenState = Me.se.Open(Me.strSearchDocument, Me.se.GetContainerType("Windows"))

      ' A document that was not found is dropped from the recent list. Any other state leaves the
      ' list unchanged.
      If os = OpenState.NotFound Then
         Me.Remove()
      End If

      Return os
   End Function

   Public Sub Remove()
      Me.recentCollection.Remove(Me.strSearchDocument)
   End Sub

   Public Overloads Function toString() As String
      Return Me.strSearchDocument
   End Function

End Class

Public Class Recent
   ''' <summary>
   ''' lstrRecent stays Nothing until Load or Add creates it, and most members check for that before
   ''' using it.
   ''' </summary>
   Private se As PlacerEngine, lstrRecent As List(Of String)

   Sub New(ByVal Parent As PlacerEngine)
      Me.se = Parent
   End Sub

   Default Public ReadOnly Property Item(ByVal Index As Integer) As RecentItem
      Get
         Dim r As RecentItem
         ' A new RecentItem is built on every read, so two reads of one index give separate
         ' objects for the same address.
         r = New RecentItem(Me.se, Me, Me.lstrRecent.Item(Index))
         Return r
      End Get
   End Property

   Public Overloads Function toString() As String
      Dim a() As String
      If Me.lstrRecent Is Nothing = True Then Return ""
      a = Me.lstrRecent.ToArray
      Return Join(a, "|")
   End Function

   Public ReadOnly Property Count As Integer
      Get
         If Me.lstrRecent Is Nothing = True Then Return 0
         ' A list holding one empty entry counts as zero.
         If Me.lstrRecent.Count = 1 Then
            If Me.lstrRecent(0).ToString = "" Then Return 0
            Return 1
         End If
         Return Me.lstrRecent.Count
      End Get
   End Property

   Public Sub Load(ByVal RecentlyOpened As String)
      If RecentlyOpened <> "" Or Not RecentlyOpened Is Nothing Then
         Me.lstrRecent = New List(Of String)
         ' For example, "a|b" gives two entries, a and b, and "a||b" keeps an empty middle entry.
         Me.lstrRecent.AddRange(RecentlyOpened.Split("|".toCharArray(0, 1)))
         ' Input of "" splits into one empty entry, so the list is reset to Nothing.
         If Me.lstrRecent.Count = 1 And Me.lstrRecent(0) = "" Then Me.lstrRecent = Nothing
      End If
   End Sub

   Public Sub Add(ByVal DocumentAddress As String)
      If Me.lstrRecent Is Nothing = True Then Me.lstrRecent = New List(Of String)
      ' Removing the address before inserting it at index 0 moves it to the front instead of
      ' duplicating it. For example, {b, a} followed by Add("a") gives {a, b}. Removing ""
      ' afterwards drops the first empty entry.
      Me.Remove(DocumentAddress)
      Me.lstrRecent.Insert(0, DocumentAddress)
      Me.Remove("")
   End Sub

   Public Sub Remove(ByVal DocumentAddress As String)
      If Me.lstrRecent Is Nothing = True Then Exit Sub
      ' List.Remove deletes only the first match and ignores an address that is not present.
      me.lstrRecent.Remove(DocumentAddress)
   End Sub
End Class

Public Class Result
   ''' <summary>
   ''' Every field has a default of zero, NotSet or an empty string, so the parameterless
   ''' constructor yields a blank record.
   ''' </summary>
   Public Id As Long = 0, Type As ResultType = ResultType.NotSet, Found As Long = 0, Errors As Integer = 0
   Public CurrentPath As String = "", OriginalPath As String = "", Position As String = "", OriginalPosition As String = ""
   Public Message As String = ""

   Public Enum ResultType
      NotSet
      Changed
      Cleared
      Loaded
      Saved
      DocumentName
      Content
      DocumentNameAndContent
      FolderName
      Total
      Started
      Stopped
      ErrorResult
      NoContent
      NoPlaces
      NoCriteria
      PlaceNotFound
      NoPermission
      Completed
      Test
   End Enum

   Sub New()

   End Sub

   Sub New(ByVal ResultId As Long, ByVal TypeOfResult As ResultType)
      Me.Id = ResultId
      Me.Type = TypeOfResult
   End Sub

   Sub New(ByVal CopyFrom As Result)
      ' All nine fields are copied, so changing the copy does not affect the source.
      Me.Id = CopyFrom.Id
      Me.Type = CopyFrom.Type
      Me.Found = CopyFrom.Found
      Me.Errors = CopyFrom.Errors
      Me.CurrentPath = CopyFrom.CurrentPath
      Me.OriginalPath = CopyFrom.OriginalPath
      Me.Position = CopyFrom.Position
      Me.OriginalPosition = CopyFrom.OriginalPosition
      Me.Message = CopyFrom.Message
   End Sub
End Class
