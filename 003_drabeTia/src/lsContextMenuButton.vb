''' <summary>
''' A button that, after normal click handling, pops up the assigned ContextMenuStrip at the current
''' mouse position; with no menu assigned it behaves like a plain button.
''' </summary>
Public Class lsContextMenuButton
   Inherits System.Windows.Forms.Button
   Private vClickMenu As ContextMenuStrip = Nothing
   Public Property ClickMenu() As ContextMenuStrip
      Set(ByVal value As ContextMenuStrip)
         vClickMenu = value
      End Set
      Get
         Return vClickMenu
      End Get
   End Property


   Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
      MyBase.OnClick(e)
      If Not vClickMenu Is Nothing Then
         vClickMenu.Show(Control.MousePosition)
      End If
   End Sub
End Class
