Imports System.Windows
Imports System.Windows.Media

Namespace UI

    ''' <summary>
    ''' A row of lvResults, and the base of the rows of lvPlaces.
    ''' </summary>
    Public Class ListItem
        Implements ComponentModel.INotifyPropertyChanged

        Private strSummary As String

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Property Name As String
        Public Property Address As String
        Public Property IconSource As ImageSource
        ''' <summary>
        ''' Set again on rows already shown (CheckLocation, GetResultWorker), so it tells its bindings.
        ''' </summary>
        Public Property Summary As String
            Get
                Return strSummary
            End Get
            Set(ByVal value As String)
                strSummary = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Summary"))
            End Set
        End Property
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
