' Stand-in for the framework library (Esri.Apf.Windows.Component): owner-draws the MenuItems it is
' given (fonts, colours, highlight, check box, image by index), and the enums its settings use.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace Esri.Apf.Windows.Component

    ''' <summary>
    ''' Draws each registered MenuItem from its own ItemSkin, kept in a dictionary keyed by the
    ''' item, and uses the skinner's public properties as fallbacks. A nullable style, an empty bar
    ''' or shadow colour, or a missing image list on the item gives way to IconStyle,
    ''' SelectMenuStyle, SelectMenuBarItemFillStyle, MenuBarColor, MenuBarItemShadowColor or
    ''' ImageList. Measuring sizes the text in the taller of the menu font and the highlight font,
    ''' so that highlighted text still fits. Drawing picks the menu bar or popup layout from the
    ''' item's parent, and an item whose text is "-" is treated as a separator.
    ''' </summary>
    Public Class Globals
        Public Enum BackColorStyles
            SolidColor
            TwoColorGradient
        End Enum

        Public Enum MenuBarItemFillStyles
            MBLinearGradient
            FillWithHiliteColor
        End Enum

        Public Enum IconStyle
            [Default]
            Office2003Style
        End Enum

        Public Enum MenuStyles
            Office2007
            XPStyle
        End Enum
    End Class

    ''' <summary>
    ''' The first SetX call for a MenuItem makes it owner-drawn and attaches the measure and draw
    ''' handlers. Items of a MainMenu are drawn as menu bar items, all others as popup items with
    ''' an image column on the left.
    ''' </summary>
    Public Class KMMenuSkinner
        Inherits System.ComponentModel.Component

        Private Const ImageSize As Integer = 16
        Private Const ImageColumn As Integer = ImageSize + 8

        ''' <summary>One item's settings; empty colours and unset styles fall back to the skinner's.</summary>
        Private Class ItemSkin
            Public BackColor As Color = SystemColors.Menu
            Public GradientMode As LinearGradientMode = LinearGradientMode.Horizontal
            Public BackColorStyle As Globals.BackColorStyles = Globals.BackColorStyles.SolidColor
            Public BarColor As Color = Color.Empty
            Public BorderColor As Color = SystemColors.Highlight
            Public CheckBoxBackColor As Color = SystemColors.Window
            Public CheckBoxHiLiteColor As Color = SystemColors.Highlight
            Public GradientLeft As Color = SystemColors.Menu
            Public GradientRight As Color = SystemColors.Menu
            Public HiLiteColor As Color = SystemColors.MenuHighlight
            Public HiLiteFont As Font
            Public HiLiteFontColor As Color = SystemColors.HighlightText
            Public ImageIndex As Integer = -1
            Public MainMenuHiLiteColor1 As Color = SystemColors.MenuHighlight
            Public MainMenuHiLiteColor2 As Color = SystemColors.MenuHighlight
            Public MainMenuSelectionColor1 As Color = SystemColors.Menu
            Public MainMenuSelectionColor2 As Color = SystemColors.Menu
            Public MenuBarItemFillStyle As Globals.MenuBarItemFillStyles?
            Public ShadowColor As Color = Color.Empty
            Public MenuFont As Font
            Public MenuFontColor As Color = SystemColors.MenuText
            Public MenuIconStyle As Globals.IconStyle?
            Public ImageList As ImageList
            Public MenuStyle As Globals.MenuStyles?
            Public ShadowUnderMBMItem As Boolean
            Public SideBarLeftColor As Color = SystemColors.Menu
            Public SideBarRightColor As Color = SystemColors.Menu
        End Class

        Private ReadOnly mItems As New Dictionary(Of MenuItem, ItemSkin)

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property IconStyle As Globals.IconStyle
        Public Property ImageList As ImageList
        Public Property MenuBarColor As Color = SystemColors.MenuBar
        Public Property MenuBarItemShadowColor As Color = SystemColors.ControlDark
        Public Property SelectMenuBarItemFillStyle As Globals.MenuBarItemFillStyles
        Public Property SelectMenuStyle As Globals.MenuStyles

#Region "Per-item settings"
        Public Sub SetBackColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).BackColor = value
        End Sub
        Public Sub SetBackColorGradientMode(ByVal item As MenuItem, ByVal value As LinearGradientMode)
            Skin(item).GradientMode = value
        End Sub
        Public Sub SetBackColorStyle(ByVal item As MenuItem, ByVal value As Globals.BackColorStyles)
            Skin(item).BackColorStyle = value
        End Sub
        Public Sub SetBarColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).BarColor = value
        End Sub
        Public Sub SetBorderColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).BorderColor = value
        End Sub
        Public Sub SetCheckBoxBackColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).CheckBoxBackColor = value
        End Sub
        Public Sub SetCheckBoxHiLiteColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).CheckBoxHiLiteColor = value
        End Sub
        Public Sub SetGradientBackColorLeft(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).GradientLeft = value
        End Sub
        Public Sub SetGradientBackColorRight(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).GradientRight = value
        End Sub
        Public Sub SetHiLiteColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).HiLiteColor = value
        End Sub
        Public Sub SetHiLiteFont(ByVal item As MenuItem, ByVal value As Font)
            Skin(item).HiLiteFont = value
        End Sub
        Public Sub SetHiLiteFontColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).HiLiteFontColor = value
        End Sub
        Public Sub SetImageIndex(ByVal item As MenuItem, ByVal value As Integer)
            Skin(item).ImageIndex = value
        End Sub
        Public Sub SetMainMenuHiLiteColor1(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).MainMenuHiLiteColor1 = value
        End Sub
        Public Sub SetMainMenuHiLiteColor2(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).MainMenuHiLiteColor2 = value
        End Sub
        Public Sub SetMainMenuSelectionGradientColor1(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).MainMenuSelectionColor1 = value
        End Sub
        Public Sub SetMainMenuSelectionGradientColor2(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).MainMenuSelectionColor2 = value
        End Sub
        Public Sub SetMenuBarItemFillStyle(ByVal item As MenuItem, ByVal value As Globals.MenuBarItemFillStyles)
            Skin(item).MenuBarItemFillStyle = value
        End Sub
        Public Sub SetMenuBarMenuItemShadowColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).ShadowColor = value
        End Sub
        Public Sub SetMenuFont(ByVal item As MenuItem, ByVal value As Font)
            Skin(item).MenuFont = value
        End Sub
        Public Sub SetMenuFontColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).MenuFontColor = value
        End Sub
        Public Sub SetMenuIconStyle(ByVal item As MenuItem, ByVal value As Globals.IconStyle)
            Skin(item).MenuIconStyle = value
        End Sub
        Public Sub SetMenuItemImageList(ByVal item As MenuItem, ByVal value As ImageList)
            Skin(item).ImageList = value
        End Sub
        Public Sub SetMenuStyle(ByVal item As MenuItem, ByVal value As Globals.MenuStyles)
            Skin(item).MenuStyle = value
        End Sub
        Public Sub SetShadowUnderMBMItem(ByVal item As MenuItem, ByVal value As Boolean)
            Skin(item).ShadowUnderMBMItem = value
        End Sub
        Public Sub SetSideBarLeftColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).SideBarLeftColor = value
        End Sub
        Public Sub SetSideBarRightColor(ByVal item As MenuItem, ByVal value As Color)
            Skin(item).SideBarRightColor = value
        End Sub

        ''' <summary>The item's settings; the first call makes the item owner-drawn by this skinner.</summary>
        Private Function Skin(ByVal item As MenuItem) As ItemSkin
            Dim s As ItemSkin = Nothing
            If Not mItems.TryGetValue(item, s) Then
                s = New ItemSkin
                mItems(item) = s
                item.OwnerDraw = True
                AddHandler item.MeasureItem, AddressOf OnMeasureItem
                AddHandler item.DrawItem, AddressOf OnDrawItem
            End If
            Return s
        End Function
#End Region

#Region "Measuring and drawing"
        Private Shared Function IsMenuBarItem(ByVal item As MenuItem) As Boolean
            Return TypeOf item.Parent Is MainMenu
        End Function

        Private Shared Function IsSeparator(ByVal item As MenuItem) As Boolean
            Return item.Text = "-"
        End Function

        Private Shared Function TextFormat(ByVal eAlignment As StringAlignment) As StringFormat
            Dim fmt As New StringFormat With {.Alignment = eAlignment, .LineAlignment = StringAlignment.Center, .HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show}
            fmt.FormatFlags = fmt.FormatFlags Or StringFormatFlags.NoWrap
            Return fmt
        End Function

        Private Shared Function LargerFont(ByVal s As ItemSkin) As Font
            Dim f As Font = If(s.MenuFont, SystemInformation.MenuFont)
            If s.HiLiteFont IsNot Nothing AndAlso s.HiLiteFont.Height > f.Height Then f = s.HiLiteFont
            Return f
        End Function

        Private Sub OnMeasureItem(ByVal sender As Object, ByVal e As MeasureItemEventArgs)
            Dim item As MenuItem = CType(sender, MenuItem)
            Dim s As ItemSkin = mItems(item)
            If IsSeparator(item) Then
                e.ItemHeight = 5
                e.ItemWidth = ImageColumn
                Return
            End If
            Dim f As Font = LargerFont(s)
            Using fmt As StringFormat = TextFormat(StringAlignment.Near)
                Dim size As SizeF = e.Graphics.MeasureString(item.Text, f, PointF.Empty, fmt)
                If IsMenuBarItem(item) Then
                    e.ItemWidth = CInt(Math.Ceiling(size.Width)) + 12
                    e.ItemHeight = Math.Max(SystemInformation.MenuHeight, CInt(Math.Ceiling(size.Height)) + 4)
                Else
                    e.ItemWidth = ImageColumn + CInt(Math.Ceiling(size.Width)) + 24
                    e.ItemHeight = Math.Max(ImageSize + 6, CInt(Math.Ceiling(size.Height)) + 6)
                End If
            End Using
        End Sub

        Private Sub OnDrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs)
            Dim item As MenuItem = CType(sender, MenuItem)
            Dim s As ItemSkin = mItems(item)
            If e.Bounds.Width <= 0 OrElse e.Bounds.Height <= 0 Then Return
            Dim bSelected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected AndAlso item.Enabled
            If IsMenuBarItem(item) Then
                DrawMenuBarItem(e, item, s, bSelected, (e.State And DrawItemState.HotLight) = DrawItemState.HotLight)
            Else
                DrawPopupItem(e, item, s, bSelected)
            End If
        End Sub

        Private Sub DrawMenuBarItem(ByVal e As DrawItemEventArgs, ByVal item As MenuItem, ByVal s As ItemSkin, ByVal bSelected As Boolean, ByVal bHot As Boolean)
            Dim g As Graphics = e.Graphics
            Dim r As Rectangle = e.Bounds
            Using back As New SolidBrush(If(s.BarColor.IsEmpty, MenuBarColor, s.BarColor))
                g.FillRectangle(back, r)
            End Using
            If bSelected OrElse bHot Then
                Dim fill As Globals.MenuBarItemFillStyles = If(s.MenuBarItemFillStyle.HasValue, s.MenuBarItemFillStyle.Value, SelectMenuBarItemFillStyle)
                Dim box As New Rectangle(r.X, r.Y, r.Width - 1, r.Height - 1)
                If fill = Globals.MenuBarItemFillStyles.FillWithHiliteColor Then
                    Using b As New SolidBrush(s.HiLiteColor)
                        g.FillRectangle(b, box)
                    End Using
                ElseIf bSelected Then
                    Using b As New LinearGradientBrush(r, s.MainMenuSelectionColor1, s.MainMenuSelectionColor2, LinearGradientMode.Vertical)
                        g.FillRectangle(b, box)
                    End Using
                Else
                    Using b As New LinearGradientBrush(r, s.MainMenuHiLiteColor1, s.MainMenuHiLiteColor2, LinearGradientMode.Vertical)
                        g.FillRectangle(b, box)
                    End Using
                End If
                Using p As New Pen(s.BorderColor)
                    g.DrawRectangle(p, box)
                End Using
                If bSelected AndAlso s.ShadowUnderMBMItem Then
                    Using p As New Pen(If(s.ShadowColor.IsEmpty, MenuBarItemShadowColor, s.ShadowColor), 2)
                        g.DrawLine(p, r.Right - 1, r.Top + 2, r.Right - 1, r.Bottom - 1)
                    End Using
                End If
            End If
            DrawText(g, item, s, r, bSelected OrElse bHot, StringAlignment.Center)
        End Sub

        Private Sub DrawPopupItem(ByVal e As DrawItemEventArgs, ByVal item As MenuItem, ByVal s As ItemSkin, ByVal bSelected As Boolean)
            Dim g As Graphics = e.Graphics
            Dim r As Rectangle = e.Bounds
            Dim bar As New Rectangle(r.X, r.Y, ImageColumn, r.Height)

            If s.BackColorStyle = Globals.BackColorStyles.TwoColorGradient Then
                Using b As New LinearGradientBrush(r, s.GradientLeft, s.GradientRight, s.GradientMode)
                    g.FillRectangle(b, r)
                End Using
            Else
                Using b As New SolidBrush(s.BackColor)
                    g.FillRectangle(b, r)
                End Using
            End If
            Dim eIconStyle As Globals.IconStyle = If(s.MenuIconStyle.HasValue, s.MenuIconStyle.Value, IconStyle)
            If eIconStyle = Globals.IconStyle.Office2003Style Then
                Using b As New LinearGradientBrush(bar, s.SideBarLeftColor, s.SideBarRightColor, LinearGradientMode.Horizontal)
                    g.FillRectangle(b, bar)
                End Using
            End If

            If IsSeparator(item) Then
                Using p As New Pen(s.BorderColor)
                    g.DrawLine(p, r.X + ImageColumn + 2, r.Y + r.Height \ 2, r.Right - 2, r.Y + r.Height \ 2)
                End Using
                Return
            End If

            If bSelected Then
                Dim box As New Rectangle(r.X + 1, r.Y + 1, r.Width - 3, r.Height - 3)
                Dim eStyle As Globals.MenuStyles = If(s.MenuStyle.HasValue, s.MenuStyle.Value, SelectMenuStyle)
                If eStyle = Globals.MenuStyles.Office2007 Then
                    Using b As New LinearGradientBrush(r, ControlPaint.LightLight(s.HiLiteColor), s.HiLiteColor, LinearGradientMode.Vertical)
                        g.FillRectangle(b, box)
                    End Using
                Else
                    Using b As New SolidBrush(s.HiLiteColor)
                        g.FillRectangle(b, box)
                    End Using
                End If
                Using p As New Pen(s.BorderColor)
                    g.DrawRectangle(p, box)
                End Using
            End If

            Dim imageBox As New Rectangle(r.X + (ImageColumn - ImageSize) \ 2, r.Y + (r.Height - ImageSize) \ 2, ImageSize, ImageSize)
            If item.Checked Then
                Dim checkBox As Rectangle = Rectangle.Inflate(imageBox, 2, 2)
                Using b As New SolidBrush(If(bSelected, s.CheckBoxHiLiteColor, s.CheckBoxBackColor))
                    g.FillRectangle(b, checkBox)
                End Using
                Using p As New Pen(s.BorderColor)
                    g.DrawRectangle(p, checkBox)
                End Using
            End If
            Dim images As ImageList = If(s.ImageList, ImageList)
            If images IsNot Nothing AndAlso s.ImageIndex >= 0 AndAlso s.ImageIndex < images.Images.Count Then
                Dim img As Image = images.Images(s.ImageIndex)
                If item.Enabled Then
                    g.DrawImage(img, imageBox)
                Else
                    ControlPaint.DrawImageDisabled(g, img, imageBox.X, imageBox.Y, s.BackColor)
                End If
            ElseIf item.Checked Then
                Using p As New Pen(If(item.Enabled, s.MenuFontColor, SystemColors.GrayText), 2)
                    g.DrawLines(p, New Point() {New Point(imageBox.X + 3, imageBox.Y + 8), New Point(imageBox.X + 6, imageBox.Y + 11), New Point(imageBox.X + 12, imageBox.Y + 4)})
                End Using
            End If

            Dim textBox As New Rectangle(r.X + ImageColumn + 4, r.Y, r.Width - ImageColumn - 8, r.Height)
            DrawText(g, item, s, textBox, bSelected, StringAlignment.Near)
        End Sub

        Private Shared Sub DrawText(ByVal g As Graphics, ByVal item As MenuItem, ByVal s As ItemSkin, ByVal r As Rectangle, ByVal bHilite As Boolean, ByVal eAlignment As StringAlignment)
            Dim f As Font = If(s.MenuFont, SystemInformation.MenuFont)
            Dim c As Color = s.MenuFontColor
            If bHilite Then
                If s.HiLiteFont IsNot Nothing Then f = s.HiLiteFont
                c = s.HiLiteFontColor
            End If
            If Not item.Enabled Then c = SystemColors.GrayText
            Using b As New SolidBrush(c)
                Using fmt As StringFormat = TextFormat(eAlignment)
                    g.DrawString(item.Text, f, b, r, fmt)
                End Using
            End Using
        End Sub
#End Region

    End Class

End Namespace
