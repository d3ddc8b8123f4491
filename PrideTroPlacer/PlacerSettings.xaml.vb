Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports PrideTro.Search
Imports PrideTro.Placer.UI

Partial Public Class PlacerSettings : Inherits Window

#Region " Private Constants, Variables and Properties "

  Private wParent As PlacerMain
  Private se As PlacerEngine

#End Region

#Region " Constructor "

  ''' <summary>
  ''' Placer settings control box.
  ''' </summary>
  Public Sub New(Parent As PlacerMain)
    ' This call is required by the designer.
    InitializeComponent()
    '
    ' Add any initialization after the InitializeComponent() call.
    '
    wParent = Parent

  End Sub

#End Region

#Region " OnMouseLeftButtonDown - to enable dragging of the window without top "

  ''' <summary>
  ''' With WindowStyle None there is no title bar, so pressing anywhere on the body drags the
  ''' window.
  ''' </summary>
  Private Sub NonRectangularWindow_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
    Me.DragMove()
  End Sub

#End Region

#Region " Initialize and Cleanup Window "

  ''' <summary>
  ''' Closing runs for every close path (Escape, Enter, OK), so the position is always stored.
  ''' </summary>
  Private Sub PlacerSettings_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    ' Save the current position of the window.
    My.Settings.SettingsPos = New System.Drawing.Point(CInt(Me.Left), CInt(Me.Top))
    My.Settings.Save()
    '
    wParent.ShowActions(wParent.CheckInput)
    wParent.Focus()
  End Sub

  Private Sub PlacerSettings_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
    If e.Key = System.Windows.Input.Key.Escape Then
      Me.Close()
    ElseIf e.Key = System.Windows.Input.Key.Enter Then
      ' Escape closes without saving; Enter saves first.
      If se.IsBusy = False Then Me.SaveValues()
      Me.Close()
    End If
  End Sub

  Private Sub PlacerSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
    ' This window has it's background hidden to prevent drag jitter.
    WindowHelper.RemoveBackground(Me, False)

    ' The engine must be taken from the parent before GetValues, which reads every option from it.
    se = wParent.se

    Me.GetValues()
    '
    If wParent.boolOptionsCentered = False Then
      ' Located at last position.
      Dim ptCurPos As System.Drawing.Point = My.Settings.SettingsPos
      ' The saved position is used only when both coordinates are above zero. A point of 0 or less
      ' on either axis keeps the default placement.
      If ptCurPos.X > 0 And ptCurPos.Y > 0 Then
        Me.Left = ptCurPos.X
        Me.Top = ptCurPos.Y
      End If
    End If
  End Sub

#End Region

#Region " Private Functions "

  Public Sub GetValues()
    cbMatchCase.IsChecked = se.MatchCase
    cbFolderName.IsChecked = se.SearchInFolderName
    cbName.IsChecked = se.SearchInDocumentName
    cbInside.IsChecked = se.SearchInDocument
    txtSizeLimit.Text = se.SizeLimitMB.ToString
    comboTypes.Text = se.DocumentTypes
    cbEnableUndo.IsChecked = se.IsUndoEnabled
    ' Only the RegularExpression technique shows as checked. Saving writes back either it or Normal, so
    ' any other technique becomes Normal.
    cbRegEx.IsChecked = (se.Technique = SearchTechnique.RegularExpression)
    cbReadOnly.IsChecked = se.IsReadOnlyProtectOn

  End Sub

  Public Sub SaveValues()
    se.MatchCase = cbMatchCase.IsChecked.GetValueOrDefault(False)
    se.SearchInFolderName = cbFolderName.IsChecked.GetValueOrDefault(False)
    se.SearchInDocumentName = cbName.IsChecked.GetValueOrDefault(False)
    se.SearchInDocument = cbInside.IsChecked.GetValueOrDefault(False)
    ' A size that is not a number keeps the limit the engine has.
    If IsNumeric(txtSizeLimit.Text) Then se.SizeLimitMB = CInt(txtSizeLimit.Text)
    se.DocumentTypes = comboTypes.Text
    '
    Dim boolIsUndo As Boolean = cbEnableUndo.IsChecked.GetValueOrDefault(False)
    se.IsUndoEnabled = boolIsUndo
    wParent.ShowUndo(boolIsUndo)
    '
    If cbRegEx.IsChecked = True Then
      se.Technique = SearchTechnique.RegularExpression
    Else
      se.Technique = SearchTechnique.Normal
    End If
    '
    wParent.btnSpecial.Visibility = WindowHelper.VisibilityCollapsed(cbRegEx.IsChecked.GetValueOrDefault(False))
    '
    se.IsReadOnlyProtectOn = cbReadOnly.IsChecked.GetValueOrDefault(False)
    '
  End Sub

  Private Sub btnOptionsHelp_Click(sender As Object, e As RoutedEventArgs)
    wParent.Help(True)
  End Sub

  Private Sub DoClose(ByVal Save As Boolean)
    ' Close the window.
    If Save And (se.IsBusy = False) Then
      Me.SaveValues()
    End If
    Me.Close()

  End Sub

#End Region

#Region " UI Events "

  Private Sub SaveAndClose(sender As Object, e As RoutedEventArgs)
    DoClose(True)
  End Sub

#End Region

End Class
