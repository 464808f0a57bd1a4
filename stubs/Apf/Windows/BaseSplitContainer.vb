' Stand-in for the framework library (Esri.Apf.Windows.Controls): a SplitContainer whose splitter
' collapses a panel on double-click and switches orientation on right-click.

Namespace Esri.Apf.Windows.Controls

    Public Class BaseSplitContainer
        Inherits SplitContainer

        Private miRestoreDistance As Integer = -1

        ''' <summary>The panel a double-click on the splitter shrinks to its minimum size (None: neither).</summary>
        Public Property PanelToCollapse As FixedPanel
        ''' <summary>Whether a double-click on the splitter collapses PanelToCollapse, and a second one restores it.</summary>
        Public Property ShowCollapse As Boolean
        ''' <summary>Whether a right-click on the splitter switches between vertical and horizontal.</summary>
        Public Property ShowOrientation As Boolean

        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            If Not ShowCollapse OrElse PanelToCollapse = FixedPanel.None Then Return
            If miRestoreDistance >= 0 Then
                SplitterDistance = miRestoreDistance
                miRestoreDistance = -1
                Return
            End If
            Dim iLength As Integer = If(Orientation = Orientation.Vertical, Width, Height)
            miRestoreDistance = SplitterDistance
            If PanelToCollapse = FixedPanel.Panel1 Then
                SplitterDistance = Panel1MinSize
            Else
                SplitterDistance = Math.Max(Panel1MinSize, iLength - SplitterWidth - Panel2MinSize)
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If ShowOrientation AndAlso e.Button = MouseButtons.Right Then
                miRestoreDistance = -1
                Orientation = If(Orientation = Orientation.Vertical, Orientation.Horizontal, Orientation.Vertical)
            End If
        End Sub

    End Class

End Namespace
