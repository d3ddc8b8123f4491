Imports System.Windows
Imports System.Windows.Controls
Imports PrideTro.Search

Namespace UI

    ''' <summary>
    ''' Icons and list commands for lvPlaces and lvResults.
    ''' </summary>
    Public Class ListHelper

        Public Shared Function GetIcon(ByVal il As ShellImageList, ByVal Path As String, ByVal Size As ImageListSize, ByVal ShowOverlays As Boolean) As System.Drawing.Icon
            Return il.GetIcon(Path, Size, ShowOverlays)
        End Function

        Public Shared Function GetImageFromIcon(ByVal icn As System.Drawing.Icon) As Image
            Dim img As New Image
            img.Source = Interop.Imaging.CreateBitmapSourceFromHIcon(icn.Handle, Int32Rect.Empty, Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
            Return img
        End Function

        Public Shared Sub ResizePlaces(ByVal il As ShellImageList, ByVal lv As ListView, ByVal Size As ImageListSize, ByVal ContainerType As Container)
            ResizeIcons(il, lv, Size, ContainerType)
        End Sub

        Public Shared Sub ResizeResults(ByVal il As ShellImageList, ByVal lv As ListView, ByVal Size As ImageListSize, ByVal ContainerType As Container)
            ResizeIcons(il, lv, Size, ContainerType)
        End Sub

        ''' <summary>
        ''' Gives each row whose item still exists its icon again at the new size.
        ''' </summary>
        Private Shared Sub ResizeIcons(ByVal il As ShellImageList, ByVal lv As ListView, ByVal Size As ImageListSize, ByVal ContainerType As Container)
            For Each li As ListItem In lv.Items
                If ContainerType.GetAddressType(li.Address) <> AddressType.NotFound Then
                    li.IconSource = GetImageFromIcon(GetIcon(il, li.Address, Size, True)).Source
                End If
            Next
            lv.Items.Refresh()
        End Sub

        ''' <summary>
        ''' After a confirmation, deletes each selected item on disk and takes its row out of the
        ''' list; a row of the places list also takes its place out of the search.
        ''' </summary>
        Public Shared Sub DeleteSelected(ByVal Parent As PlacerMain, ByVal lv As ListView, ByVal ContainerType As Container)
            If lv.SelectedItems.Count = 0 Then Exit Sub
            If MessageBox.Show("Delete the " & lv.SelectedItems.Count.ToString & " selected items?", "Delete Items",
                               MessageBoxButton.OKCancel, MessageBoxImage.Question) <> MessageBoxResult.OK Then Exit Sub
            For Each li As ListItem In lv.SelectedItems.Cast(Of ListItem).ToList
                Dim boolDeleted As Boolean
                If ContainerType.GetAddressType(li.Address) = AddressType.Folder Then
                    boolDeleted = ContainerType.DeleteFolder(li.Address, 0)
                Else
                    boolDeleted = ContainerType.DeleteDocument(li.Address)
                End If
                If boolDeleted Then
                    lv.Items.Remove(li)
                    If lv Is Parent.lvPlaces Then Parent.se.Places.Remove(li.Address)
                End If
            Next
            Parent.CollapseRecurse()
        End Sub

        ''' <summary>
        ''' Starts the inline edit of the selected row's name.
        ''' </summary>
        Public Shared Sub RenameSelected(ByVal Parent As PlacerMain, ByVal lv As ListView)
            If lv.SelectedItem Is Nothing Then Exit Sub
            Dim item As DependencyObject = lv.ItemContainerGenerator.ContainerFromItem(lv.SelectedItem)
            If item Is Nothing Then Exit Sub
            Dim eb As Editing.EditBox = WindowHelper.FindVisualChildByName(Of Editing.EditBox)(item, "ebName")
            If eb IsNot Nothing Then eb.BeginEdit()
        End Sub

    End Class

End Namespace
