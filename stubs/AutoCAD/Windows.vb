' Stand-in for Autodesk.AutoCAD.Windows: the palette set (a WinForms window with one tab per palette),
' the main window and the colour dialog.

Imports System.Windows.Forms

Namespace Autodesk.AutoCAD.Windows

    <Flags>
    Public Enum DockSides
        None = 0
        Left = 1
        Right = 2
    End Enum

    ''' <summary>A host window (the main window): its location, and whether it was given the focus.</summary>
    Public Class Window

        Public Enum State
            Normal
            Minimized
        End Enum

        Private pLocation As System.Drawing.Point = New System.Drawing.Point(0, 0)
        Private pFocusCount As Integer

        Friend Sub New()
        End Sub

        Friend Property Location As System.Drawing.Point
            Get
                Return pLocation
            End Get
            Set(value As System.Drawing.Point)
                pLocation = value
            End Set
        End Property

        ''' <summary>Gives the window the keyboard focus (counted, the console host has no real window).</summary>
        Friend Sub Focus()
            pFocusCount += 1
        End Sub

        Friend ReadOnly Property FocusCount As Integer
            Get
                Return pFocusCount
            End Get
        End Property
    End Class

    ''' <summary>A palette set: a tool window with one tab page per palette. Its place, size and docking are
    ''' kept per GUID while the program runs, so a new palette set with the same GUID reappears where the last was.</summary>
    Public Class PaletteSet
        Implements IDisposable

        Private Structure SavedState
            Friend Location As System.Drawing.Point
            Friend Size As System.Drawing.Size
            Friend Dock As DockSides
        End Structure

        Private Shared ReadOnly pSavedStates As New Dictionary(Of Guid, SavedState)

        Private ReadOnly pToolId As Guid
        Private ReadOnly pForm As Form
        Private ReadOnly pTabs As TabControl
        Private pDock As DockSides = DockSides.None
        Private pDockEnabled As DockSides = DockSides.Left Or DockSides.Right
        Private pPaletteSize As System.Drawing.Size = System.Drawing.Size.Empty
        Private pLocationWhenRestored As System.Drawing.Point? = Nothing

        Public Sub New(name As String, toolId As Guid)
            pToolId = toolId
            pForm = New Form With {
                .Text = name,
                .FormBorderStyle = FormBorderStyle.SizableToolWindow,
                .StartPosition = FormStartPosition.Manual,
                .ShowInTaskbar = False,
                .MaximizeBox = False
            }
            pTabs = New TabControl With {.Dock = DockStyle.Fill}
            pForm.Controls.Add(pTabs)
            AddHandler pForm.FormClosing, AddressOf FormClosing
            Dim saved As SavedState
            If pSavedStates.TryGetValue(toolId, saved) Then
                pForm.Location = saved.Location
                pForm.Size = saved.Size
                pDock = saved.Dock
                ApplyDock()
            End If
        End Sub

        ''' <summary>The window showing the palettes.</summary>
        Friend ReadOnly Property Form As Form
            Get
                Return pForm
            End Get
        End Property

        ''' <summary>The tab control holding one page per palette, in the order added.</summary>
        Friend ReadOnly Property Tabs As TabControl
            Get
                Return pTabs
            End Get
        End Property

        ''' <summary>Closing the window by hand only hides it, as the host does with palettes.</summary>
        Private Sub FormClosing(sender As Object, e As FormClosingEventArgs)
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Close()
            End If
        End Sub

        Private Sub SaveState()
            If pForm.IsDisposed Then Return
            pSavedStates(pToolId) = New SavedState With {.Location = Location, .Size = pForm.Size, .Dock = pDock}
        End Sub

        ''' <summary>A docked palette set stands full height against the left or right edge of the screen.</summary>
        Private Sub ApplyDock()
            If pDock = DockSides.None Then Return
            Dim area As System.Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
            Dim x As Integer = If(pDock = DockSides.Left, area.Left, area.Right - pForm.Width)
            pForm.Bounds = New System.Drawing.Rectangle(x, area.Top, pForm.Width, area.Height)
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return pForm.IsDisposed
            End Get
        End Property

        Public Property MinimumSize As System.Drawing.Size
            Get
                Return pForm.MinimumSize
            End Get
            Set(value As System.Drawing.Size)
                pForm.MinimumSize = value
            End Set
        End Property

        ''' <summary>The side the palette set is docked at; only sides in DockEnabled are accepted.</summary>
        Public Property Dock As DockSides
            Get
                Return pDock
            End Get
            Set(value As DockSides)
                If value <> DockSides.None AndAlso (value And pDockEnabled) <> value Then
                    Throw New ArgumentException("Docking at " & value.ToString() & " is not enabled.", NameOf(value))
                End If
                pDock = value
                ApplyDock()
            End Set
        End Property

        ''' <summary>The sides the palette set may dock at; a palette set docked elsewhere floats again.</summary>
        Public Property DockEnabled As DockSides
            Get
                Return pDockEnabled
            End Get
            Set(value As DockSides)
                pDockEnabled = value
                If pDock <> DockSides.None AndAlso (pDock And value) <> pDock Then pDock = DockSides.None
            End Set
        End Property

        ''' <summary>Adds a palette: a tab page with the control filling it.</summary>
        Public Sub Add(name As String, control As Control)
            pPaletteSize = New System.Drawing.Size(Math.Max(pPaletteSize.Width, control.Width), Math.Max(pPaletteSize.Height, control.Height))
            Dim page As New TabPage(name)
            control.Dock = DockStyle.Fill
            page.Controls.Add(control)
            pTabs.TabPages.Add(page)
        End Sub

        ''' <summary>Selects the palette at that index (0 = the first added).</summary>
        Public Sub Activate(index As Integer)
            pTabs.SelectedIndex = index
        End Sub

        Public Property Visible As Boolean
            Get
                Return pForm.Visible
            End Get
            Set(value As Boolean)
                If value Then
                    pForm.Show()
                    ApplyDock()
                Else
                    pForm.Hide()
                End If
            End Set
        End Property

        ''' <summary>Moving a docked palette set makes it float. A minimised one takes its new place when restored
        ''' (Mono's form drops a location set while minimised).</summary>
        Public Property Location As System.Drawing.Point
            Get
                Return If(pLocationWhenRestored, pForm.Location)
            End Get
            Set(value As System.Drawing.Point)
                pDock = DockSides.None
                If pForm.WindowState = FormWindowState.Minimized Then
                    pLocationWhenRestored = value
                Else
                    pForm.Location = value
                End If
            End Set
        End Property

        ''' <summary>The location in device-independent units (1/96 inch), converted with the screen's resolution.</summary>
        Public Property DeviceIndependentLocation As System.Windows.Point
            Get
                Dim scale As System.Drawing.SizeF = DpiScale()
                Return New System.Windows.Point(Location.X / scale.Width, Location.Y / scale.Height)
            End Get
            Set(value As System.Windows.Point)
                Dim scale As System.Drawing.SizeF = DpiScale()
                Location = New System.Drawing.Point(CInt(Math.Round(value.X * scale.Width)), CInt(Math.Round(value.Y * scale.Height)))
            End Set
        End Property

        Private Function DpiScale() As System.Drawing.SizeF
            Using g As System.Drawing.Graphics = pForm.CreateGraphics()
                Return New System.Drawing.SizeF(g.DpiX / 96.0F, g.DpiY / 96.0F)
            End Using
        End Function

        Public Property WindowState As Window.State
            Get
                Return If(pForm.WindowState = FormWindowState.Minimized, Window.State.Minimized, Window.State.Normal)
            End Get
            Set(value As Window.State)
                pForm.WindowState = If(value = Window.State.Minimized, FormWindowState.Minimized, FormWindowState.Normal)
                If value = Window.State.Normal AndAlso pLocationWhenRestored.HasValue Then
                    pForm.Location = pLocationWhenRestored.Value
                    pLocationWhenRestored = Nothing
                End If
            End Set
        End Property

        Public Property Size As System.Drawing.Size
            Get
                Return pForm.Size
            End Get
            Set(value As System.Drawing.Size)
                pForm.Size = value
            End Set
        End Property

        ''' <summary>The size the palettes were designed for (the largest control added).</summary>
        Public ReadOnly Property PaletteSize As System.Drawing.Size
            Get
                Return pPaletteSize
            End Get
        End Property

        ''' <summary>Hides the palette set; Visible = True shows it again.</summary>
        Public Sub Close()
            SaveState()
            pForm.Hide()
        End Sub

        ''' <summary>Destroys the window. The palette controls belong to the caller and are taken out first, not disposed.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If pForm.IsDisposed Then Return
            SaveState()
            For Each page As TabPage In pTabs.TabPages
                page.Controls.Clear()
            Next
            pForm.Dispose()
        End Sub
    End Class

    ''' <summary>The host's colour dialog: picks a colour index, 0 = ByBlock, 1-255, 256 = ByLayer.</summary>
    Public Class ColorDialog
        Private pColor As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 256)

        Public Sub New()
        End Sub

        Public Property Color As Colors.Color
            Get
                Return pColor
            End Get
            Set(value As Colors.Color)
                pColor = value
            End Set
        End Property

        ''' <summary>Shows the dialog modally; True (and Color set) when closed with OK.</summary>
        Public Function ShowModal() As Boolean
            Dim startIndex As Short = If(pColor Is Nothing, 256S, pColor.ColorIndex)
            Using form As New ColorIndexForm(startIndex)
                If form.ShowDialog() <> DialogResult.OK Then Return False
                Dim index As Short = CShort(form.IndexInput.Value)
                pColor = If(index = 0, Colors.Color.FromColorIndex(Colors.ColorMethod.ByBlock, 0), Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, index))
                Return True
            End Using
        End Function
    End Class

    ''' <summary>The form behind ColorDialog.ShowModal: a colour index field with OK and Cancel.</summary>
    Friend Class ColorIndexForm
        Inherits Form

        Friend ReadOnly IndexInput As NumericUpDown
        Friend ReadOnly ButtonOK As Button
        Friend ReadOnly ButtonCancel As Button

        Friend Sub New(startIndex As Short)
            Text = "Select Color"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            ClientSize = New System.Drawing.Size(260, 100)
            Dim caption As New Label With {.Text = "Colour index (0 = ByBlock, 256 = ByLayer):", .Location = New System.Drawing.Point(10, 10), .AutoSize = True}
            IndexInput = New NumericUpDown With {.Minimum = 0, .Maximum = 256, .Value = startIndex, .Location = New System.Drawing.Point(10, 32), .Width = 80}
            ButtonOK = New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New System.Drawing.Point(90, 66)}
            ButtonCancel = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New System.Drawing.Point(175, 66)}
            Controls.AddRange(New Control() {caption, IndexInput, ButtonOK, ButtonCancel})
            AcceptButton = ButtonOK
            CancelButton = ButtonCancel
        End Sub
    End Class

End Namespace
