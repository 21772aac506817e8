' Draws the keyword list box that tGetKeyWord shows in its popup, and lets it take navigation keys
' while the console keeps focus. Each item's background is cleared and then tinted for pressed,
' hot or selected state. An optional thumbnail is drawn next, with the label to its right. Up,
' Down, PageUp and PageDown pressed in the console are passed to the list, so the user can move
' through the matches without leaving the input line.
Imports MainClassLibrary

Partial Public Class tGetKeyWord

#Region "Init"
    Protected Class KeyWordListBox : Inherits MainClassLibrary.ListBoxButtons

#Region "Public Methods"
        Public Sub New()
            MyBase.New
        End Sub

#End Region
#Region "Protected Methods"
        ''' <summary>
        ''' Hot and pressed tinting is drawn inside a 2-pixel inset. The content area is then moved
        ''' a further 2 right and 4 down. For bounds (0,0,200,30), the inset gives (2,2,196,26) and
        ''' the content area becomes X=4, Y=6, Width=192. A 16-pixel-wide thumbnail then pushes the
        ''' text to X=22 and narrows it to 174.
        ''' </summary>
        Protected Overrides Sub DrawItemInternal(g As Graphics, e As System.Windows.Forms.DrawItemEventArgs)
            If e.Index <> -1 Then
                ' Have to redraw the background because it may still displaying funny stuff that was caused
                ' by previously selected things. Also our list does not support alternating colors
                If e.Index >= Items.Count Then
                    'on delete the listbox may report an index past the end of Items, so skip drawing.
                    Exit Sub
                End If

                Dim ts As KeyWordArgs = Items(e.Index)

                Using backBrush As New SolidBrush(BackColor)
                    g.FillRectangle(backBrush, e.Bounds)
                End Using
                Dim rect As Rectangle = Rectangle.Inflate(e.Bounds, -2, -2)

                ' The index is compared with mouseDownIndex before mouseHotIndex, so an item that
                ' is both pressed and hot draws as Clicked. The Selected state is drawn only when
                ' the item is neither pressed nor hot.
                Select Case e.Index
                    Case mouseDownIndex
                        renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Clicked)
                    Case mouseHotIndex
                        renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Hot)
                    Case Else
                        If e.State And DrawItemState.Selected Then
                            renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Selected)
                        End If
                End Select
                rect.X += 2
                rect.Y += 4
                rect.Width -= 4
                If ts.Thumbnail IsNot Nothing Then
                    g.DrawImage(ts.Thumbnail, New RectangleF(rect.Location, ts.Thumbnail.Size))
                    rect.X += ts.Thumbnail.Width + 2
                    rect.Width -= ts.Thumbnail.Width + 2
                End If
                ' WordEllipsis with SingleLine cuts a long label with an ellipsis instead of
                ' wrapping it onto a second line that the row height could not show.
                System.Windows.Forms.TextRenderer.DrawText(g, ts.Label, Font, rect, ForeColor, Color.Transparent, TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordEllipsis)

            End If
        End Sub

#End Region
#Region "Overridden Methods"
        ''' <summary>
        ''' When the list has focus, messages get default handling. Otherwise, only key-downs of the
        ''' four navigation keys are re-sent to this control's own window procedure, and True is
        ''' returned so the console does not also act on them. All other messages fall through to
        ''' the base handling.
        ''' </summary>
        Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
            If Me.Focused Then
                PreProcessMessage = MyBase.PreProcessMessage(m)
            Else
                Select Case CType(m.Msg, MainClassLibrary.WM_MessageEnum)
                    Case MainClassLibrary.WM_MessageEnum.KeyDown
                        Select Case CType(CInt(m.WParam), Keys)
                            Case Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown
                                ' The copy is aimed at this list's handle because the incoming
                                ' message was addressed to the console window.
                                Dim m2 As Message = New Message
                                m2.HWnd = Handle.ToInt64
                                m2.Msg = m.Msg
                                m2.LParam = m.LParam
                                m2.WParam = m.WParam
                                ' Focus is taken before the key is delivered, so later keystrokes
                                ' go through the focused branch above.
                                Focus()
                                MyBase.WndProc(m2)
                                Return True
                        End Select
                End Select
                Return MyBase.PreProcessMessage(m)
            End If
        End Function

#End Region
    End Class
#End Region

End Class
