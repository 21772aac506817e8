Imports System.Drawing

Namespace MathExpressions
    Partial Public MustInherit Class Atom

        ''' <summary>
        ''' Draws the text from ToString in the default font, with the anchor on the baseline, as
        ''' Measure measured it.
        ''' </summary>
        Friend Overridable Sub Draw(g As Graphics, anchor As PointF, pen As Pen) Implements IGraphical.Draw
            anchor.Y -= lAscent
            g.DrawString(Me.ToString, lParentExpression.GetFont(lExponentLevel, FontContextEnum.Default), pen.Brush, anchor, MathExpression.StringFormat)
            SaveCharLayouts(New RectangleF(anchor, lSize))
        End Sub

        ''' <summary>
        ''' Shares box evenly among the atom's input characters.
        ''' </summary>
        Friend Sub SaveCharLayouts(box As RectangleF)
            Dim w As Single = box.Width / Math.Max(1, charRng.Length)
            For i As Integer = 0 To charRng.Length - 1
                SaveCharLayout(charRng.StartIndex + i, New RectangleF(box.X + i * w, box.Y, w, box.Height))
            Next
        End Sub

        ''' <summary>
        ''' Records where the input character at index was drawn, when the parent expression saves
        ''' its layout for the editing caret.
        ''' </summary>
        Protected Sub SaveCharLayout(index As Integer, rect As RectangleF)
            If Not saveLayout Then Exit Sub
            Dim mx As MathExpression = DirectCast(lParentExpression, MathExpression)
            If mx.charLayouts IsNot Nothing AndAlso 0 <= index AndAlso index < mx.charLayouts.Length Then mx.charLayouts(index) = rect
            isLayoutSaved = True
        End Sub

    End Class
End Namespace
