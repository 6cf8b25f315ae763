Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class page_TerraformingList
  Inherits ui_Page_Template

  ''' <summary>
  ''' Wires a panel, a scrollbar and a filter box to the page's handlers and keeps the terraforming
  ''' list in step with the filter. The constructor takes colors from the panel, zeroes the
  ''' scrollbar and clears the filter text, then attaches the handlers. Update and Filtering both
  ''' rebuild mGroups from module_terraforming with the current mask and the saved group states,
  ''' then repaint.
  ''' </summary>
  Public Sub New(_container As Panel, _scroll As myVScrollBar, _filter As TextBox)
    Container = _container
    Scroll = _scroll
    Filter = _filter
    mForeColor = Color.Black
    mBackColor = Color.White
    If Container IsNot Nothing Then
      mForeColor = Container.ForeColor
      mBackColor = Container.BackColor
      AddHandler Container.Paint, AddressOf Paint
      AddHandler Container.MouseMove, AddressOf MouseMove
      AddHandler Container.MouseLeave, AddressOf MouseLeave
      AddHandler Container.MouseWheel, AddressOf MouseWheel
      AddHandler Container.MouseClick, AddressOf MouseClick
    End If
    If Scroll IsNot Nothing Then
      ' The range is reset before the handlers are attached, so this reset raises no Scrolling
      ' call.
      _scroll.Value = 0
      _scroll.Maximum = 0
      _scroll.Minimum = 0
      AddHandler Scroll.ValueChanged, AddressOf Scrolling
      AddHandler Scroll.Scrolling, AddressOf Scrolling
    End If
    If Filter IsNot Nothing Then
      ' The text is cleared before TextChanged is hooked, so no filtering runs during
      ' construction.
      Filter.Text = ""
      AddHandler Filter.TextChanged, AddressOf FilterChanged
    End If
    mGroupsState = New Collection
    mEventEnabled = True
  End Sub

  Public Sub Update()
    mGroups = module_terraforming.GetTerraformingList(mFilterMask, mGroupsState)
    Painting()
  End Sub

  Protected Overrides Sub Filtering(mask As String)
   ' mask must not be Nothing, because Length is read before any check.
   If mask.Length = 0 Then mask = Nothing
    mFilterMask = mask
    ' watching state groups can affect filtering so ...
    If mask Is Nothing Then
      ' clear filter - restore state if need
      For Each state As GroupState In mGroupsState
        If state.RestoreToState IsNot Nothing Then
          state.State = state.RestoreToState
          state.RestoreToState = Nothing
        End If
      Next
    Else
      ' filtering - open all groups
      ' and save last state
      For Each state As GroupState In mGroupsState
        ' Only the first non-empty mask saves the earlier state; later keystrokes keep that saved
        ' value instead of the forced False. For example, a group at True saves True on "a", keeps
        ' it on "ab", and gets it back when the text is cleared.
        If state.RestoreToState Is Nothing Then
          state.RestoreToState = state.State
        End If
        state.State = False
      Next
    End If
    ' get filtered list
    mGroups = GetTerraformingList(mFilterMask, mGroupsState)
    Painting()
  End Sub

End Class
