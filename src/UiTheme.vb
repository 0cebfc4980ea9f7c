' Holds one module-wide palette that SetTheme fills for light or dark mode, then pushes those
' colors onto Windows Forms controls. ApplyToForm styles the form and walks its control tree
' recursively through ApplyToControl. It also sets the window title bar through DWM attributes.
' Menus get a renderer built on ThemeColorTable, which copies the palette when it is constructed.
' Because styling reads the fields at call time, SetTheme must run before ApplyToForm or
' ApplyToContextMenu, and controls already styled keep their old colors until one of those is
' called again.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices

Public Module UiTheme

    ''' <summary>
    ''' Light is 0, so the default value of the enum, and the initial value of _currentTheme, is the
    ''' light theme.
    ''' </summary>
    Public Enum AppTheme
        Light = 0
        Dark = 1
    End Enum

    ''' <summary>
    ''' Sets one DWM attribute on a window. Every caller here ignores the returned HRESULT, so an
    ''' attribute id the running Windows does not recognise fails silently.
    ''' </summary>
    <DllImport("dwmapi.dll")>
    Private Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer,
                                           ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    ''' <summary>
    ''' DWM attribute ids. 20 and 19 both switch on a dark title bar, with 19 being the id older
    ''' Windows 10 builds used. 35 and 36 set the caption and title text colors and take effect only
    ''' on Windows 11.
    ''' </summary>
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE As Integer = 20
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE_OLD As Integer = 19
    Private Const DWMWA_CAPTION_COLOR As Integer = 35
    Private Const DWMWA_TEXT_COLOR As Integer = 36

    ''' <summary>
    ''' Palette shared by every styling method. The initial values equal the light branch of
    ''' SetTheme, so styling without ever calling SetTheme gives the light look.
    ''' </summary>
    Private _currentTheme As AppTheme = AppTheme.Light
    Private _colorFormBg As Color = Color.White
    Private _colorCardBg As Color = Color.White
    Private _colorText As Color = Color.Black
    Private _colorMutedText As Color = Color.Black
    Private _colorBorder As Color = Color.FromArgb(229, 231, 235)
    Private _colorPrimary As Color = Color.FromArgb(147, 197, 253)
    Private _colorPrimaryHover As Color = Color.FromArgb(96, 165, 250)
    Private _colorButtonSecondary As Color = Color.FromArgb(248, 250, 252)

    Public ReadOnly Property CurrentTheme As AppTheme
        Get
            Return _currentTheme
        End Get
    End Property

    ''' <summary>
    ''' Only a case-insensitive "dark" yields Dark; Nothing, empty or any other text, such as "Dark
    ''' mode", falls back to Light. ToStorageName produces names this accepts, so the pair
    ''' round-trips.
    ''' </summary>
    Public Function ParseTheme(name As String) As AppTheme
        If String.Equals(name, "dark", StringComparison.OrdinalIgnoreCase) Then
            Return AppTheme.Dark
        End If

        Return AppTheme.Light
    End Function

    Public Function ToStorageName(theme As AppTheme) As String
        If theme = AppTheme.Dark Then
            Return "Dark"
        End If

        Return "Light"
    End Function

    ''' <summary>
    ''' Only swaps the palette fields; nothing on screen changes until ApplyToForm or
    ''' ApplyToContextMenu runs again. Dark returns early, so the light assignments below act as the
    ''' default branch.
    ''' </summary>
    Public Sub SetTheme(theme As AppTheme)
        _currentTheme = theme

        If theme = AppTheme.Dark Then
            _colorFormBg = Color.FromArgb(14, 22, 36)
            _colorCardBg = Color.FromArgb(23, 35, 56)
            _colorText = Color.FromArgb(242, 246, 255)
            _colorMutedText = Color.FromArgb(175, 194, 232)
            _colorBorder = Color.FromArgb(42, 62, 99)
            _colorPrimary = Color.FromArgb(46, 107, 230)
            _colorPrimaryHover = Color.FromArgb(58, 120, 240)
            _colorButtonSecondary = Color.FromArgb(30, 46, 74)
            Return
        End If

        _colorFormBg = Color.White
        _colorCardBg = Color.White
        _colorText = Color.Black
        _colorMutedText = Color.Black
        _colorBorder = Color.FromArgb(229, 231, 235)
        _colorPrimary = Color.FromArgb(147, 197, 253)
        _colorPrimaryHover = Color.FromArgb(96, 165, 250)
        _colorButtonSecondary = Color.FromArgb(248, 250, 252)
    End Sub

    ''' <summary>
    ''' A form of Nothing is ignored. The font is replaced only when its family differs, so a form
    ''' already on that family keeps its own size and style.
    ''' </summary>
    Public Sub ApplyToForm(form As Form)
        If form Is Nothing Then Return

        form.BackColor = _colorFormBg
        form.ForeColor = _colorText
        If form.Font Is Nothing OrElse form.Font.Name <> "Segoe UI" Then
            form.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        End If

        ' Only direct children are listed here; ApplyToControl recurses into each child's own
        ' Controls, so nested panels and their contents are reached too.
        For Each c As Control In form.Controls
            ApplyToControl(c)
        Next

        ' Reading form.Handle inside ApplyTitleBar creates the window handle if needed. DWM
        ' attributes belong to a handle, so the HandleCreated hook reapplies them with the theme
        ' current at that moment whenever the form recreates its handle.
        ApplyTitleBar(form)
        AddHandler form.HandleCreated, Sub() ApplyTitleBar(form)
    End Sub

    Private Sub ApplyTitleBar(form As Form)
        ' Any failure, such as a disposed form or a missing dwmapi.dll, is swallowed so title-bar
        ' theming never stops the caller.
        Try
            Dim dark As Boolean = (_currentTheme = AppTheme.Dark)
            Dim value As Integer = If(dark, 1, 0)
            ' Try newer and older DWM dark-mode attribute IDs.
            DwmSetWindowAttribute(form.Handle, DWMWA_USE_IMMERSIVE_DARK_MODE, value, Marshal.SizeOf(GetType(Integer)))
            DwmSetWindowAttribute(form.Handle, DWMWA_USE_IMMERSIVE_DARK_MODE_OLD, value, Marshal.SizeOf(GetType(Integer)))

            ' ColorTranslator.ToWin32 puts red in the low byte. The dark caption color (20, 34,
            ' 58) becomes 58*65536 + 34*256 + 20 = 3809812.
            If dark Then
                ' Explicitly paint caption/text in Windows 11 where supported.
                Dim caption As Integer = ColorTranslator.ToWin32(Color.FromArgb(20, 34, 58))
                Dim text As Integer = ColorTranslator.ToWin32(Color.FromArgb(242, 246, 255))
                DwmSetWindowAttribute(form.Handle, DWMWA_CAPTION_COLOR, caption, Marshal.SizeOf(GetType(Integer)))
                DwmSetWindowAttribute(form.Handle, DWMWA_TEXT_COLOR, text, Marshal.SizeOf(GetType(Integer)))
            Else
                Dim caption As Integer = ColorTranslator.ToWin32(Color.White)
                Dim text As Integer = ColorTranslator.ToWin32(Color.Black)
                DwmSetWindowAttribute(form.Handle, DWMWA_CAPTION_COLOR, caption, Marshal.SizeOf(GetType(Integer)))
                DwmSetWindowAttribute(form.Handle, DWMWA_TEXT_COLOR, text, Marshal.SizeOf(GetType(Integer)))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>Restyle a detached ContextMenuStrip when it opens (controls are often not under the Form).</summary>
    Public Sub ApplyToContextMenu(menu As ContextMenuStrip)
        ' A new renderer is built from the palette as it is now, because ThemeColorTable keeps
        ' copies of the colors rather than reading the module fields later.
        If menu Is Nothing Then Return

        menu.BackColor = _colorCardBg
        menu.ForeColor = _colorText
        menu.Renderer = New ToolStripProfessionalRenderer(
            New ThemeColorTable(_currentTheme, _colorCardBg, _colorText, _colorBorder, _colorPrimary, _colorPrimaryHover))
        ApplyToolStripItems(menu.Items)
    End Sub

    ''' <summary>
    ''' Select Case True runs only the first matching case, so order matters. LinkLabel derives from
    ''' Label and must be tested before it. Every Panel subclass, such as FlowLayoutPanel or
    ''' TableLayoutPanel, takes the card background. Whichever case matches, children are styled
    ''' afterwards by the loop at the end.
    ''' </summary>
    Private Sub ApplyToControl(ctrl As Control)
        If ctrl Is Nothing Then Return

        Select Case True
            Case TypeOf ctrl Is Button
                StyleButton(DirectCast(ctrl, Button))
            Case TypeOf ctrl Is TextBox
                Dim tb = DirectCast(ctrl, TextBox)
                tb.BorderStyle = BorderStyle.FixedSingle
                ' Inputs use their own darker fill in dark mode rather than the card color; in
                ' light mode they are plain white.
                tb.BackColor = If(_currentTheme = AppTheme.Dark, Color.FromArgb(18, 30, 48), Color.White)
                tb.ForeColor = _colorText
                tb.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
            Case TypeOf ctrl Is ComboBox
                Dim cb = DirectCast(ctrl, ComboBox)
                cb.FlatStyle = FlatStyle.Flat
                cb.BackColor = If(_currentTheme = AppTheme.Dark, Color.FromArgb(18, 30, 48), Color.White)
                cb.ForeColor = _colorText
                cb.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
            Case TypeOf ctrl Is DateTimePicker
                Dim dp = DirectCast(ctrl, DateTimePicker)
                dp.CalendarMonthBackground = If(_currentTheme = AppTheme.Dark, Color.FromArgb(18, 30, 48), Color.White)
                dp.CalendarForeColor = _colorText
            Case TypeOf ctrl Is ListView
                Dim lv = DirectCast(ctrl, ListView)
                lv.BackColor = _colorCardBg
                lv.ForeColor = _colorText
                lv.BorderStyle = BorderStyle.FixedSingle
            Case TypeOf ctrl Is Panel
                Dim pnl = DirectCast(ctrl, Panel)
                pnl.BackColor = _colorCardBg
                ' Keep border color in sync.
                If TypeOf pnl Is ModernPanel Then
                    CType(pnl, ModernPanel).BorderColor = _colorBorder
                End If
            Case TypeOf ctrl Is MenuStrip
                Dim ms = DirectCast(ctrl, MenuStrip)
                ms.BackColor = _colorCardBg
                ms.ForeColor = _colorText
                ms.Renderer = New ToolStripProfessionalRenderer(
                    New ThemeColorTable(_currentTheme, _colorCardBg, _colorText, _colorBorder, _colorPrimary, _colorPrimaryHover))
                ApplyToolStripItems(ms.Items)
            Case TypeOf ctrl Is LinkLabel
                Dim ll = DirectCast(ctrl, LinkLabel)
                ll.LinkColor = _colorPrimary
                ll.ActiveLinkColor = _colorPrimaryHover
                ll.VisitedLinkColor = _colorPrimary
            Case TypeOf ctrl Is Label
                Dim lbl = DirectCast(ctrl, Label)
                ' Bold labels keep their font and get full-strength text. Non-bold captions ending
                ' in a colon are made bold. Everything else gets the muted color, which equals the
                ' normal text color in the light palette.
                If lbl.Font IsNot Nothing AndAlso lbl.Font.Bold Then
                    lbl.ForeColor = _colorText
                ElseIf IsFieldCaptionLabel(lbl) Then
                    ' Input / field captions ("Display name:") - same scale as inputs but bold.
                    lbl.ForeColor = _colorText
                    lbl.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold, GraphicsUnit.Point)
                Else
                    lbl.ForeColor = _colorMutedText
                End If
            Case TypeOf ctrl Is PictureBox
                ' Logo / marks: avoid painting theme-secondary boxes on white card shells.
                Dim pb = DirectCast(ctrl, PictureBox)
                ' Only borderless picture boxes become transparent and show the parent's
                ' background; bordered ones keep their BackColor.
                If pb.BorderStyle = BorderStyle.None Then
                    pb.BackColor = Color.Transparent
                End If
        End Select

        For Each child As Control In ctrl.Controls
            ApplyToControl(child)
        Next
    End Sub

    ''' <summary>
    ''' Recurses through each menu item's drop-down, so every nesting level gets the palette and its
    ''' own renderer. Items that are not ToolStripMenuItem, such as separators, only get the text
    ''' color.
    ''' </summary>
    Private Sub ApplyToolStripItems(items As ToolStripItemCollection)
        If items Is Nothing Then Return
        For Each item As ToolStripItem In items
            item.ForeColor = _colorText
            Dim mi = TryCast(item, ToolStripMenuItem)
            If mi IsNot Nothing Then
                mi.BackColor = _colorCardBg
                If mi.DropDown IsNot Nothing Then
                    mi.DropDown.BackColor = _colorCardBg
                    mi.DropDown.ForeColor = _colorText
                    mi.DropDown.Renderer = New ToolStripProfessionalRenderer(
                        New ThemeColorTable(_currentTheme, _colorCardBg, _colorText, _colorBorder, _colorPrimary, _colorPrimaryHover))
                    ApplyToolStripItems(mi.DropDownItems)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Primary buttons use the primary fill, with its hover shade for both hover and press. Other
    ''' buttons use the secondary surface, with fixed hover and press shades chosen per theme.
    ''' </summary>
    Private Sub StyleButton(btn As Button)
        Dim isPrimary = IsPrimaryAction(btn.Text)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseDownBackColor = If(isPrimary, _colorPrimaryHover, If(_currentTheme = AppTheme.Dark, Color.FromArgb(38, 58, 92), Color.FromArgb(225, 230, 242)))
        btn.FlatAppearance.MouseOverBackColor = If(isPrimary, _colorPrimaryHover, If(_currentTheme = AppTheme.Dark, Color.FromArgb(42, 64, 100), Color.FromArgb(232, 237, 246)))
        btn.Cursor = Cursors.Hand

        If isPrimary Then
            btn.BackColor = _colorPrimary
            ' Text on the primary fill is white in dark mode and black in light mode, to contrast
            ' with the darker dark-mode primary and the paler light-mode one.
            btn.ForeColor = If(_currentTheme = AppTheme.Dark, Color.White, Color.Black)
            btn.FlatAppearance.BorderColor = _colorPrimary
        Else
            ' Every non-primary button uses the theme secondary surface so the full
            ' button (not only the flat border painted by FlatAppearance) matches dark mode.
            btn.BackColor = _colorButtonSecondary
            btn.ForeColor = _colorText
            btn.FlatAppearance.BorderColor = _colorBorder
        End If
    End Sub

    ''' <summary>
    ''' Decides by button caption only. The text is trimmed and lowercased and must equal one of the
    ''' listed phrases exactly, so " Save " is primary but "Save As" or "&amp;Save" is not.
    ''' </summary>
    Private Function IsPrimaryAction(buttonText As String) As Boolean
        If String.IsNullOrWhiteSpace(buttonText) Then Return False
        Dim t = buttonText.Trim().ToLowerInvariant()
        Return t = "save" OrElse
               t = "add account" OrElse
               t = "record" OrElse
               t = "fetch info" OrElse
               t = "change" OrElse
               t = "reset password"
    End Function


    ''' <summary>
    ''' Color table for ToolStripProfessionalRenderer. Colors are copied in at construction, so a
    ''' table keeps the palette of the moment it was built.
    ''' </summary>
    Private Class ThemeColorTable
        Inherits ProfessionalColorTable

        Private ReadOnly _theme As AppTheme
        Private ReadOnly _cardBg As Color
        Private ReadOnly _text As Color
        Private ReadOnly _border As Color
        Private ReadOnly _primary As Color
        Private ReadOnly _primaryHover As Color

        Public Sub New(theme As AppTheme, cardBg As Color, text As Color, border As Color,
                       primary As Color, primaryHover As Color)
            _theme = theme
            _cardBg = cardBg
            _text = text
            _border = border
            _primary = primary
            _primaryHover = primaryHover
        End Sub

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return _cardBg
            End Get
        End Property

        ''' <summary>
        ''' The hover highlight comes from fixed per-theme shades rather than from the palette
        ''' values passed in.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return If(_theme = AppTheme.Dark, Color.FromArgb(38, 58, 92), Color.FromArgb(232, 237, 246))
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return _border
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return _border
            End Get
        End Property

        ''' <summary>
        ''' Both gradient ends return the same color, which gives a flat hover fill instead of a
        ''' gradient.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return MenuItemSelected
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return MenuItemSelected
            End Get
        End Property

        ''' <summary>
        ''' A pressed item fades from the primary color through to its hover shade.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return _primary
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
            Get
                Return _primary
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return _primaryHover
            End Get
        End Property

        ''' <summary>
        ''' The image margin matches the drop-down background, so no separate strip shows beside
        ''' menu items.
        ''' </summary>
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return _cardBg
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return _cardBg
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return _cardBg
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return _border
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return _border
            End Get
        End Property
    End Class

    ''' <summary>
    ''' True only when the trimmed text ends with a colon: "Email :" qualifies, while "Name: Bob"
    ''' and blank text do not.
    ''' </summary>
    Private Function IsFieldCaptionLabel(lbl As Label) As Boolean
        If lbl Is Nothing Then Return False
        Dim t = If(lbl.Text, "").Trim()
        If t.Length = 0 Then Return False
        If t.EndsWith(":", StringComparison.Ordinal) Then Return True
        Return False
    End Function

End Module
