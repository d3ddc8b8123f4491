Imports System.Windows
Imports System.Windows.Media

Namespace UI

    ''' <summary>
    ''' A row of lvResults, and the base of the rows of lvPlaces.
    ''' </summary>
    Public Class ListItem
        Public Property Name As String
        Public Property Address As String
        Public Property IconSource As ImageSource
        Public Property Summary As String
        ''' <summary>
        ''' A colour string such as "#FFFFF0F0" that the row style binds to Background; Nothing keeps
        ''' the list's own.
        ''' </summary>
        Public Property BackgroundColor As String
    End Class

    Public Class PlaceListItem
        Inherits ListItem

        ''' <summary>
        ''' Visible for folders, whose Subfolders box applies; Hidden for documents.
        ''' </summary>
        Public Property SubfolderOptionVisibility As Visibility
        Public Property IsFolder As Boolean
        Public Property ItemCount As Long
    End Class

End Namespace
