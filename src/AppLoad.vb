' Runs an AutoCAD extension that builds a palette with three tabs and registers commands that
' prepare copies of wall borders and place, move, erase and hatch detector blocks. It also reacts
' to document activation, save and quit events. The nested Initialize class runs at load: it
' checks registration, connects, stores a parent folder of the assembly in settings, builds the
' palette and, with auto-load on, shows it through Commands.AppLoad. Both nested classes share the
' outer class's Shared fields for the palette set, its three user controls and the registration
' flag, so the palette is built once and reused. Each drawing command records the last message ID
' on entry, locks the document, releases the lock and any transaction in Finally, and then shows
' the messages added since that ID. Shutdown goes through myFinalize, which is reached both from
' Terminate and from the BeginQuit handler that AppLoad attaches.
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>
''' The outer class only holds the shared state; the nested Initialize and Commands classes read and
''' write its Private Shared fields directly.
''' </summary>
Public Class AppLoad

    ''' <summary>
    ''' pAppName names the palette set and appears in every load and error message, so changing it
    ''' also renames the palette window.
    ''' </summary>
    Friend Const pAppName As String = "EldeFen"

    ''' <summary>
    ''' The single palette set shared by both nested classes. It stays Nothing until
    ''' InitializeValues_UserInterface builds it, and myFinalize sets it back to Nothing, which is
    ''' how AppLoad knows to build it again.
    ''' </summary>
    Shared WithEvents pPaletteSet As Autodesk.AutoCAD.Windows.PaletteSet

    ''' <summary>
    ''' Starts True so that the first Initialize runs the registration check. Once the check returns
    ''' False the flag stays False, the check is not repeated, and AppLoad returns without doing
    ''' anything.
    ''' </summary>
    Private Shared pIsRegistered As Boolean = True
    ''' <summary>
    ''' No code here changes this flag, so Initialize opens the palette through Commands.AppLoad
    ''' right after building it.
    ''' </summary>
    Private Shared pAutoLoad As Boolean = True

    ''' <summary>
    ''' The three controls are created lazily and become the palette's tabs.
    ''' EldeFen_createNewDetector also reads pMainUI for the selected detector type and elevation,
    ''' so that command needs the UI to exist.
    ''' </summary>
    Private Shared pMainUI As UC_Main = Nothing
    Private Shared pAuswertungenUI As ucAuswertung = Nothing
    Private Shared pQueryAndReplaceUI As UC_QueryAndReplace = Nothing

    ''' <summary>
    ''' The extension entry point that AutoCAD calls on load and unload; Commands also uses its
    ''' Shared helpers to rebuild and tear down the UI.
    ''' </summary>
    Public Class Initialize
        Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

        Private Sub IExtensionApplication_Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
            ' Captures the newest message ID before any work, so MessagesErrOccured and
            ' MessagesShow below only consider messages added during this load.
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
            Dim lFI As System.IO.FileInfo = New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
            ' The check runs only while pIsRegistered is still True. The assembly file's
            ' last-write date, formatted as yyyyMMdd, is one of its inputs, so a rebuilt DLL
            ' passes a different date.
            If pIsRegistered Then pIsRegistered = RegUpdate.Registration.Registration.TORTERIO_isregistered("TORTERIO_BrspToolsMelder", "57", My.Application.Info.Version.Major.ToString, lFI.LastWriteTime.ToString("yyyyMMdd"), False, False, "")

            If pIsRegistered Then
                ' Everything that needs AutoCAD runs only after AcConnect succeeds: the settings
                ' path, the palette and the event hooks. Otherwise a message is recorded in the
                ' Else branch.
                If AcConnect() Then
                    Dim sPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
                    ' Each Left(..., LastIndexOf("\")) drops the last path segment together with
                    ' its backslash, so three calls climb from the DLL to the folder two levels
                    ' above its own. For example C:\A\B\C\D\App.dll becomes C:\A\B\C\D, then
                    ' C:\A\B\C, then C:\A\B, which is stored as C:\A\B\. Each step needs a
                    ' backslash to find: LastIndexOf returns -1 otherwise, and Left throws on a
                    ' negative length.
                    sPath = Left(sPath, sPath.LastIndexOf("\"))
                    sPath = Left(sPath, sPath.LastIndexOf("\"))
                    sPath = Left(sPath, sPath.LastIndexOf("\"))
                    My.Settings.TORTERIOAcadAppsPath = sPath & "\"

                    ' Each later step is skipped once an error has been recorded since prevMsgID,
                    ' so a failure stops the chain without throwing.
                    If Not MessagesErrOccured(prevMsgID) Then AcSendMessage(
                        ($"Loading {pAppName}-Modules:"),
                        True, False)

                    ' Builds the three controls and the palette set; it records its own errors,
                    ' which the next check then sees.
                    If Not MessagesErrOccured(prevMsgID) Then InitializeValues_UserInterface()

                    ' With auto-load on, the palette opens immediately, as if the user had run
                    ' EldeFen_LOAD.
                    If pAutoLoad AndAlso
                    Not MessagesErrOccured(prevMsgID) Then
                        Commands.AppLoad()
                    End If

                    ' DocumentActivated lets DocChanged attach the save hook to each drawing that
                    ' becomes active, since the hook below only covers the drawing that is active
                    ' at load time.
                    AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentActivated, AddressOf DocChanged

                    Dim doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                    If doc IsNot Nothing Then
                        ' Removing before adding leaves exactly one DocSaved subscription on this
                        ' database; RemoveHandler on a handler that is not attached does nothing.
                        RemoveHandler doc.Database.SaveComplete, AddressOf DocSaved
                        AddHandler doc.Database.SaveComplete, AddressOf DocSaved
                    End If

                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd($"Could not initialize {pAppName} (TORTERIOAcConn)",
                                                     "TORTERIO.EldeFen.AppLoad.Initialize.IExtensionApplication_Initialize")
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd(
                                ("Fehler bei Registrierung der " & pAppName & "-Lizenz" & vbNewLine & "Bitte kontaktieren Sie Planungsbüro Musterfirma (hotline@musterfirma.example)"),
                                "Lizenzprüfung EldeFen")
            End If

            ' Any error recorded since prevMsgID is shown and then turned into an exception that
            ' leaves Initialize. The text is licence-specific when the registration check failed
            ' and general otherwise.
            If MessagesErrOccured(prevMsgID) Then
                MessagesShow(prevMsgID)
                If Not pIsRegistered Then
                    Throw New System.Exception("Fehler bei Registrierung der '" & pAppName & "'-Lizenz")
                Else
                    Throw New System.Exception("Fehler bei Initialisieren von " & pAppName)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Terminate runs when the extension is unloaded at shutdown; it shares myFinalize with the
        ''' BeginQuit handler.
        ''' </summary>
        Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
            myFinalize()
        End Sub

        ''' <summary>
        ''' Runs on each DocumentActivated event. Any exception is swallowed, so a failing hook
        ''' never interrupts switching drawings.
        ''' </summary>
        Public Sub DocChanged(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
            Try
                Dim doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                If doc IsNot Nothing Then
                    ' Remove-then-add as in Initialize: activating the same drawing again must not
                    ' stack a second handler, or each save would run the block export twice.
                    RemoveHandler doc.Database.SaveComplete, AddressOf DocSaved
                    AddHandler doc.Database.SaveComplete, AddressOf DocSaved
                End If
            Catch ex As System.Exception
            End Try
        End Sub

        ''' <summary>
        ''' The sender of SaveComplete is the saved Database. GetDocument maps it back to its
        ''' Document, and e.FileName is the name the drawing was saved under; both are handed to
        ''' mExportBlks.ExportBlks.
        ''' </summary>
        Public Shared Sub DocSaved(sender As Object, e As Autodesk.AutoCAD.DatabaseServices.DatabaseIOEventArgs)
            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.GetDocument(sender)

            mExportBlks.ExportBlks(acDoc, e.FileName)
        End Sub

        ''' <summary>
        ''' Shared teardown reached from Terminate and from BeginQuit, so it can run twice. The
        ''' IsDisposed checks and the Nothing assignments make a second run skip the palette and the
        ''' main control.
        ''' </summary>
        Public Shared Sub myFinalize()
            ' On Error Resume Next lets each step run even if an earlier one throws, so settings
            ' are saved first and the disconnect still happens after a UI failure.
            On Error Resume Next

            My.Settings.Save()
            ' The palette set is closed before it is disposed, and the field is cleared, so a
            ' later AppLoad would build a fresh set.
            If pPaletteSet IsNot Nothing AndAlso Not pPaletteSet.IsDisposed Then
                pPaletteSet.Close()
                pPaletteSet.Dispose()
                pPaletteSet = Nothing
            End If
            ' Only the main control is finalized and cleared here; the other two fields keep their
            ' references, so a rebuild reuses those controls.
            If pMainUI IsNot Nothing AndAlso Not pMainUI.IsDisposed Then
                pMainUI.myFinalize()
                pMainUI = Nothing
            End If
            AcDisConnect()
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Builds the UI on demand and may be called repeatedly: each control and the palette set
        ''' is created only while its field is Nothing, so later calls reuse them.
        ''' </summary>
        Public Shared Sub InitializeValues_UserInterface()
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

            ' The two nested Try blocks tag their messages: (1) covers the palette set setup, and
            ' (2) covers creating the controls.
            Try

                If pMainUI Is Nothing Then pMainUI = New UC_Main
                If pAuswertungenUI Is Nothing Then pAuswertungenUI = New ucAuswertung
                If pQueryAndReplaceUI Is Nothing Then pQueryAndReplaceUI = New UC_QueryAndReplace
                If pPaletteSet Is Nothing Then

                    Try
                        ' A fixed Guid gives the palette set the same identity in every session.
                        pPaletteSet = New Autodesk.AutoCAD.Windows.PaletteSet(pAppName, New Guid("0A269D19-D04B-434E-B8EB-E0456700FF90"))

                        ' The palette starts floating with a minimum size of 200 wide by 500 high.
                        pPaletteSet.MinimumSize = New System.Drawing.Size(200, 500)
                        pPaletteSet.Dock = Autodesk.AutoCAD.Windows.DockSides.None
                        ' AcadApp_VersionMain is compared as a string. Below "18" docking is
                        ' switched off entirely; otherwise the palette may dock only on the left
                        ' or right.
                        If AcadApp_VersionMain < "18" Then
                            pPaletteSet.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.None
                        Else
                            pPaletteSet.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.Left Or Autodesk.AutoCAD.Windows.DockSides.Right
                        End If
                        ' Tab order matters: Activate(0) in AppLoad and PaletteUndock selects the
                        ' first tab added, Main.
                        pPaletteSet.Add("Main", pMainUI)
                        pPaletteSet.Add("Auswertungen", pAuswertungenUI)
                        pPaletteSet.Add("AnfrageUndErsetung", pQueryAndReplaceUI)

                    Catch ex As System.Exception
                        MessageAdd($"{pAppName} loading - Error", "TORTERIO.EldeFen.AppLoad.Initialize.InitializeValues_UserInterface (1)", ex)
                    End Try

                    ' The loaded message is sent once, when the palette set is first created, and
                    ' is sent even when the inner Catch has recorded an error.
                    AcSendMessage($"{pAppName} loaded", True, False)
                End If

            Catch ex As System.Exception
                MessageAdd($"{pAppName} loading - Error.", "TORTERIO.EldeFen.AppLoad.Initialize.InitializeValues_UserInterface (2)", ex)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Holds the AutoCAD command entry points; each CommandMethod string is the command name the
    ''' user types at the prompt.
    ''' </summary>
    Public Class Commands

        <CommandMethod("EldeFen_LOAD")>
        Public Shared Sub AppLoad()

            ' Does nothing when registration failed, so the palette opens only after the check has
            ' passed.
            If pIsRegistered Then
                Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
                ' Rebuilds the UI when the palette set has not been made yet or was cleared by
                ' myFinalize.
                If pPaletteSet Is Nothing Then Initialize.InitializeValues_UserInterface()

                If Not pPaletteSet Is Nothing AndAlso
                    Not pPaletteSet.IsDisposed Then
                    Try
                        ' Activate(0) brings the Main tab to the front before the set is made
                        ' visible.
                        pPaletteSet.Activate(0)
                        pPaletteSet.Visible = True 'https://adndevblog.typepad.com/autocad/2014/09/detecting-autocad-2015-palette-states.html
                        ' Below string version "18", a palette found docked, for example when
                        ' restored that way, is made floating and moved to screen point 100,100,
                        ' in line with the DockEnabled setting made at creation.
                        If pPaletteSet.Dock <> Autodesk.AutoCAD.Windows.DockSides.None Then
                            If AcadApp_VersionMain < "18" Then
                                pPaletteSet.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.None
                                pPaletteSet.Dock = Autodesk.AutoCAD.Windows.DockSides.None
                                pPaletteSet.Location = New System.Drawing.Point(100, 100)
                            End If
                        End If

                        ' BeginQuit is hooked here rather than in Initialize, so myFinalize runs
                        ' on quit only once the palette has been opened. Removing first keeps a
                        ' single subscription across repeated EldeFen_LOAD calls.
                        RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.BeginQuit, AddressOf BeginQuit
                        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.BeginQuit, AddressOf BeginQuit
                    Catch ex As System.Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("UserInterface could Not be activated", "TORTERIO.EldeFen.AppLoad.Commands.AppLoad", ex)
                    End Try
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("UserInterface Not initialized", "TORTERIO.EldeFen.AppLoad.Commands.AppLoad")
                End If

                ' Shows the errors recorded during this command, starting after prevMsgID.
                If MessagesErrOccured(prevMsgID) Then TORTERIOTools.TORTERIOMessaging.MessagesShow(prevMsgID)

            End If

        End Sub

        ''' <summary>
        ''' Recovery command for a palette that is docked, minimised, shrunk or out of view; it does
        ''' nothing when the palette set has not been built.
        ''' </summary>
        <CommandMethod("EldeFen_PaletteUndock")>
        Public Shared Sub EldeFen_PaletteUndock()
            If Not pPaletteSet Is Nothing AndAlso
                Not pPaletteSet.IsDisposed Then
                ' Dock is set to None first, so the location set next applies to a floating
                ' window.
                pPaletteSet.Dock = Autodesk.AutoCAD.Windows.DockSides.None
                ' Places the palette at the main window's position. The point is wrapped in a WPF
                ' Point because DeviceIndependentLocation takes device-independent units.
                Dim appWinLoc As System.Drawing.Point = AcadVersionSpecific.getAppWindowLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                pPaletteSet.DeviceIndependentLocation = New System.Windows.Point(appWinLoc.X, appWinLoc.Y) 'sorgt dafür dass Fenster "sichtbar ist (stimmt nicht immer)
                If pPaletteSet.WindowState = Autodesk.AutoCAD.Windows.[Window].State.Minimized Then pPaletteSet.WindowState = Autodesk.AutoCAD.Windows.[Window].State.Normal
                ' A palette narrower than half its PaletteSize width is reset to the full
                ' PaletteSize. For example, with a PaletteSize 300 wide, a width of 120 is below
                ' 150 and becomes 300, while a width of 160 is kept.
                If pPaletteSet.Size.Width < (pPaletteSet.PaletteSize.Width / 2) Then
                    pPaletteSet.Size = New System.Drawing.Size(pPaletteSet.PaletteSize.Width, pPaletteSet.PaletteSize.Height)
                End If

                ' As in AppLoad, the Main tab is activated and the main control made visible.
                pPaletteSet.Activate(0)

                pMainUI.Visible = True 'https://adndevblog.typepad.com/autocad/2014/09/detecting-autocad-2015-palette-states.html
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the working copy of the walls: it clears the WORK layer and then copies the
        ''' walls from the configured source layers into it.
        ''' </summary>
        <CommandMethod("EldeFen_prepareBorders")>
        Public Shared Sub EldeFen_prepareBorders()
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim acDL As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing

            Dim succ As Boolean = True

            Try
                acDoc = TORTERIOAcConn.AcadDocument_Current
                ' The document lock is needed to write to the drawing; the Finally releases it on
                ' every path.
                acDL = acDoc.LockDocument

                If succ Then
                    '?Bordernamen Work löschen
                    Dim selSet As Autodesk.AutoCAD.EditorInput.SelectionSet = getSelectionSet(acDoc.Editor, My.Settings.AppConfig_WallLayerName_WORK, True)
                    ' Old copies are erased first, so repeated runs do not stack duplicate borders
                    ' on the WORK layer. When the selection returns Nothing there is nothing to
                    ' erase and succ stays True.
                    If Not selSet Is Nothing Then succ = delAllBySelSet(selSet)
                End If

                If succ Then
                    ' Copies into the WORK layer; succ becomes False when nothing was copied, but
                    ' no message is added for that case here.
                    Dim copyCount = prepareRoomBorders(acDoc, True, True, My.Settings.AppConfig_WallLayerNames_SOURCE, My.Settings.AppConfig_WallLayerName_WORK, 1, 0.3, 0)
                    succ = copyCount > 0
                End If

                ' Redraws the screen so the erased and copied entities show at once.
                FlushGraphics(acDoc)

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting walls", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_getWalls", ex)
            Finally
                If Not acDL Is Nothing Then
                    acDL.Dispose()
                    acDL = Nothing
                End If
            End Try

            ' Unlike AppLoad, any new message opens the message display, not only an error.
            If prevMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(prevMsgID)
        End Sub

        <CommandMethod("EldeFen_delBorders")>
        Public Shared Sub EldeFen_delBorders()
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim acDL As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing

            Dim succ As Boolean = True

            Try
                acDoc = TORTERIOAcConn.AcadDocument_Current
                acDL = acDoc.LockDocument

                If succ Then
                    '?Bordernamen Work löschen
                    Dim selSet As Autodesk.AutoCAD.EditorInput.SelectionSet = getSelectionSet(acDoc.Editor, My.Settings.AppConfig_WallLayerName_WORK, True)
                    If Not selSet Is Nothing Then succ = delAllBySelSet(selSet)
                End If

                FlushGraphics(acDoc)

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error deleting copied borders Of walls", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_delBorders", ex)
            Finally
                If Not acDL Is Nothing Then
                    acDL.Dispose()
                    acDL = Nothing
                End If
            End Try

            If prevMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(prevMsgID)
        End Sub

        <CommandMethod("EldeFen_delOffsetBorders")>
        Public Shared Sub EldeFen_delOffsetBorders()
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim acDL As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing

            Dim succ As Boolean = True

            Try
                acDoc = TORTERIOAcConn.AcadDocument_Current
                acDL = acDoc.LockDocument

                If succ Then
                    '?Bordernamen offsets Löschen
                    Dim selSet As Autodesk.AutoCAD.EditorInput.SelectionSet = getSelectionSet(acDoc.Editor, My.Settings.AppConfig_WallDistLines_Layer, True)
                    If Not selSet Is Nothing Then succ = delAllBySelSet(selSet)
                End If

                FlushGraphics(acDoc)

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error deleting Offset-Lines (min dist To wall).", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_delOffsetBorders", ex)
            Finally
                If Not acDL Is Nothing Then
                    acDL.Dispose()
                    acDL = Nothing
                End If
            End Try

            If prevMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(prevMsgID)
        End Sub

        <CommandMethod("EldeFen_drawDetectorHatches")>
        Public Shared Sub EldeFen_drawDetectorHatches()
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim acDL As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim acTA As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Dim succ As Boolean = True

            Try
                acDoc = TORTERIOAcConn.AcadDocument_Current
                acDL = acDoc.LockDocument

                If succ Then
                    ' The detector block names come from AppConfigFile.sharedInstance, so the
                    ' command stops early with a message when no configuration is loaded.
                    If AppConfigFile.sharedInstance Is Nothing Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting AppConfigFile.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch")
                        succ = False
                    End If
                End If

                If succ Then
                    ' This first transaction only reads the borders. It is disposed without
                    ' Commit, which aborts it, because nothing in it needs saving.
                    acTA = acDoc.Database.TransactionManager.StartTransaction
                    succ = Not acTA Is Nothing
                End If


                '?? evtl Borders besondes bei den Räumen übergeben welche innen sind
                '?? Liste der innen vorhandenen Räume holen und übergebene werden ausgefiltert

                '??Liste von Melder holen
                Dim borders As System.Collections.Generic.List(Of AppObjects.BorderItem) = Nothing
                ' Both border reads return False on failure. A failure skips the disposal below,
                ' which leaves acTA open for the outer Finally to dispose.
                If succ Then succ = getBordersCached(acDoc, acTA, My.Settings.AppConfig_WallLayerName_WORK, False, borders)
                Dim bordersIgnore As System.Collections.Generic.List(Of AppObjects.BorderItem) = Nothing
                If succ Then succ = getBordersCached(acDoc, acTA, My.Settings.AppConfig_WallLayerName_WORKIGNORE, True, bordersIgnore)

                If succ AndAlso Not acTA Is Nothing Then
                    acTA.Dispose()
                    acTA = Nothing
                End If

                Dim dBlRefIdsSTD As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = Nothing
                If succ Then
                    ' The block names of a group are joined with commas because a selection filter
                    ' treats a comma-separated string as alternatives. An empty selection leaves
                    ' the collection Nothing rather than empty.
                    Dim selSet As Autodesk.AutoCAD.EditorInput.SelectionSet = getSelectionSet_ByBlockNames(acDoc.Editor, Join(AppConfigFile.sharedInstance.getDetectorBlockNamesSTD.ToArray, ","), "*", True)
                    If Not selSet Is Nothing Then
                        If selSet.Count > 0 Then
                            dBlRefIdsSTD = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection(selSet.GetObjectIds)
                        End If
                        ' The selection set is disposed as soon as its ObjectIds have been copied
                        ' into the collection.
                        selSet.Dispose()
                        selSet = Nothing
                    End If
                End If

                Dim dBlRefIdsZWD As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = Nothing
                If succ Then
                    Dim selSet As Autodesk.AutoCAD.EditorInput.SelectionSet = getSelectionSet_ByBlockNames(acDoc.Editor, Join(AppConfigFile.sharedInstance.getDetectorBlockNamesZWD.ToArray, ","), "*", True)
                    If Not selSet Is Nothing Then
                        If selSet.Count > 0 Then
                            dBlRefIdsZWD = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection(selSet.GetObjectIds)
                        End If
                        selSet.Dispose()
                        selSet = Nothing
                    End If
                End If

                Dim dBlRefIdsZWB As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = Nothing
                If succ Then
                    Dim selSet As Autodesk.AutoCAD.EditorInput.SelectionSet
                    selSet = getSelectionSet_ByBlockNames(acDoc.Editor, Join(AppConfigFile.sharedInstance.getDetectorBlockNamesZWB.ToArray, ","), "*", True)
                    If Not selSet Is Nothing Then
                        If selSet.Count > 0 Then
                            dBlRefIdsZWB = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection(selSet.GetObjectIds)
                        End If
                        selSet.Dispose()
                        selSet = Nothing
                    End If
                End If

                ' At least one of the three groups must have yielded blocks. With none, the
                ' command stops here with a message and no hatch is erased.
                If succ Then
                    succ = Not dBlRefIdsSTD Is Nothing OrElse
                        Not dBlRefIdsZWB Is Nothing OrElse
                        Not dBlRefIdsZWD Is Nothing
                    If Not succ Then TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting detectors, no detectors found", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch")
                End If

                '?? Alle bestehenden Schraffierungen in dem Bereich löschen
                If succ Then
                    ' Old hatches on all three hatch layers are erased before drawing, so each run
                    ' replaces them instead of stacking copies.
                    Dim hatchLayerFilters As String = My.Settings.AppConfig_DetectorSTD_HatchLayer & "," & My.Settings.AppConfig_DetectorZWB_HatchLayer & "," & My.Settings.AppConfig_DetectorZWD_HatchLayer
                    ' Only HATCH entities are erased here, whereas EldeFen_delDetectorHatches also
                    ' removes LWPOLYLINE and CIRCLE entities on the same layers.
                    Dim selSet As Autodesk.AutoCAD.EditorInput.SelectionSet = getSelectionSet_ByObjectType(acDoc.Editor, "HATCH", hatchLayerFilters, True)
                    If Not selSet Is Nothing Then
                        If selSet.Count > 0 Then
                            succ = delAllBySelSet(selSet)
                        End If
                    End If
                End If

                If succ Then
                    Try
                        ' A second transaction is opened for writing. ModelSpace is opened
                        ' ForWrite once and passed to every drawHatch call.
                        acTA = acDoc.Database.TransactionManager.StartTransaction

                        Dim acBT As Autodesk.AutoCAD.DatabaseServices.BlockTable = acTA.GetObject(acDoc.Database.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                        Dim acMSBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = acTA.GetObject(acBT(Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                        '??Alle Melder durchlaufen

                        If Not dBlRefIdsSTD Is Nothing Then
                            ' Every group is drawn by the same AppObjects.drawHatch with the WORK
                            ' borders; the three loops differ only in the collection they walk.
                            For Each blId As Autodesk.AutoCAD.DatabaseServices.ObjectId In dBlRefIdsSTD
                                AppObjects.drawHatch(blId, acTA, acMSBTR, borders)
                            Next
                        End If

                        If Not dBlRefIdsZWB Is Nothing Then
                            For Each blId As Autodesk.AutoCAD.DatabaseServices.ObjectId In dBlRefIdsZWB
                                AppObjects.drawHatch(blId, acTA, acMSBTR, borders)
                            Next
                        End If

                        '??Je nach Melderart Radius dazu berechnen
                        '??Je nach Melderart Hatchpoly zeichnen
                        If Not dBlRefIdsZWD Is Nothing Then
                            For Each blId As Autodesk.AutoCAD.DatabaseServices.ObjectId In dBlRefIdsZWD
                                AppObjects.drawHatch(blId, acTA, acMSBTR, borders)
                            Next
                        End If

                        ' One Commit covers the hatches of all groups, so an exception in any
                        ' drawHatch disposes the transaction uncommitted and leaves none of this
                        ' run's hatches.
                        acTA.Commit()

                        FlushGraphics(acDoc)
                    Catch ex As System.Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Error evaluating through detectors.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch", ex)
                        succ = False
                    Finally
                        ' The inner Finally clears acTA after disposing it, so the outer Finally
                        ' does not dispose it again.
                        If Not acTA Is Nothing Then
                            acTA.Dispose()
                            acTA = Nothing
                        End If
                    End Try
                End If

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error drawing hatches For detectors.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch", ex)
            Finally
                If Not acTA Is Nothing Then
                    acTA.Dispose()
                    acTA = Nothing
                End If
                If Not acDL Is Nothing Then
                    acDL.Dispose()
                    acDL = Nothing
                End If
            End Try

            If prevMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(prevMsgID)
        End Sub

        <CommandMethod("EldeFen_delDetectorHatches")>
        Public Shared Sub EldeFen_delDetectorHatches()
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim acDL As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing

            Dim succ As Boolean = True

            Try
                acDoc = TORTERIOAcConn.AcadDocument_Current
                acDL = acDoc.LockDocument

                If succ Then
                    '?alle MelderHatches in bestimmten Layer(n) löschen
                    Dim hatchLayerFilters As String = My.Settings.AppConfig_DetectorSTD_HatchLayer & "," & My.Settings.AppConfig_DetectorZWB_HatchLayer & "," & My.Settings.AppConfig_DetectorZWD_HatchLayer
                    Dim selSet As Autodesk.AutoCAD.EditorInput.SelectionSet = getSelectionSet_ByObjectType(acDoc.Editor, "HATCH,LWPOLYLINE,CIRCLE", hatchLayerFilters, True)
                    If Not selSet Is Nothing Then
                        If selSet.Count > 0 Then
                            succ = delAllBySelSet(selSet)
                        End If
                    End If
                End If

                FlushGraphics(acDoc)

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting walls", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_delDetectorHatches", ex)
            Finally
                If Not acDL Is Nothing Then
                    acDL.Dispose()
                    acDL = Nothing
                End If
            End Try

            If prevMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(prevMsgID)
        End Sub

        <CommandMethod("EldeFen_createNewDetector")>
        Public Shared Sub EldeFen_createNewDetector()
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim acDL As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim acTA As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Dim succ As Boolean = True

            Try
                acDoc = TORTERIOAcConn.AcadDocument_Current
                acDL = acDoc.LockDocument
                ' One transaction spans the whole command. It is committed only after the EED is
                ' written, so any failed check, a cancelled pick or an exception disposes it
                ' uncommitted and rolls back the layers, hatch and block created along the way.
                acTA = acDoc.Database.TransactionManager.StartTransaction

                '??Wie soll die Eingabe aussehen, Art des Melders, Radius oder Punkt
                Dim det As AppConfigFile.DetectorType = Nothing
                If succ Then
                    ' The detector type is looked up by the text of the type combo box on the main
                    ' tab, so pMainUI must exist. An unknown name stops the command.
                    det = AppConfigFile.getDetectorByName(pMainUI.COMB_DetectorTypes.Text)
                    succ = Not det Is Nothing
                End If

                Dim radius As Double = -1
                If succ Then
                    ' Val reads only a dot as the decimal separator, so a comma typed in the
                    ' elevation box is replaced first: "2,5" becomes "2.5" and reads as 2.5, while
                    ' text that is not a number reads as 0. The detector type's default member
                    ' turns this elevation into a radius, which must be positive.
                    radius = det(Val(pMainUI.TXT_DetectorElev.Text.Replace(",", ".")))
                    succ = radius > 0
                    If Not succ Then TORTERIOTools.TORTERIOMessaging.MessageAdd("Radius has To be > 0.0", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch")
                End If

                ' The configured scale factor is applied to all three axes of the inserted block
                ' and must be positive.
                Dim scalefactor As Double = My.Settings.AppConfig_InsertScalefactor
                If succ Then
                    succ = scalefactor > 0
                    If Not succ Then TORTERIOTools.TORTERIOMessaging.MessageAdd("Scalefactor has To be > 0.0", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch")
                End If

                Dim blName As String = ""
                If succ Then
                    blName = det.BlockName
                    succ = blName.Trim.Length > 0
                    If Not succ Then TORTERIOTools.TORTERIOMessaging.MessageAdd("No blockname defined", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch")
                End If

                '??check whether block exist
                '?vorläufig einmal verangene
                Dim acBtr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
                If succ Then
                    ' The block definition must already exist in the drawing; this command imports
                    ' nothing.
                    acBtr = getBlockDef(acTA, acDoc.Database, blName, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    succ = Not acBtr Is Nothing
                    If Not succ Then TORTERIOTools.TORTERIOMessaging.MessageAdd($"Blockdefinition For name '{blName}' not found.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch")
                End If

                Dim objIdBlockLayer As Autodesk.AutoCAD.DatabaseServices.ObjectId = Nothing
                If succ Then
                    ' Both layers are obtained through the detector type inside the same
                    ' transaction; an invalid or erased ObjectId counts as a failure.
                    objIdBlockLayer = det.createBlockLayer(acDoc.Database, acTA)
                    succ = objIdBlockLayer.IsValid AndAlso Not objIdBlockLayer.IsErased
                    If Not succ Then TORTERIOTools.TORTERIOMessaging.MessageAdd($"BlockLayer-creation for detector '{det.Name}' failed.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch")
                End If

                Dim objIdHatchLayer As Autodesk.AutoCAD.DatabaseServices.ObjectId = Nothing
                If succ Then
                    objIdHatchLayer = det.createHatchLayer(acDoc.Database, acTA)
                    succ = objIdHatchLayer.IsValid AndAlso Not objIdHatchLayer.IsErased
                    If Not succ Then TORTERIOTools.TORTERIOMessaging.MessageAdd($"HatchLayer-creation for detector '{det.Name}' failed.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_showDetectorHatch")
                End If

                Dim borders As List(Of AppObjects.BorderItem) = Nothing
                If succ Then
                    succ = getBordersCached(acDoc, acTA, My.Settings.AppConfig_WallLayerName_WORK, False, borders)
                End If
                Dim bordersIgnore As List(Of AppObjects.BorderItem) = Nothing
                If succ Then
                    succ = getBordersCached(acDoc, acTA, My.Settings.AppConfig_WallLayerName_WORKIGNORE, True, bordersIgnore)
                End If

                If succ Then
                    Dim acMSBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = getModelSpace(acTA, acDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    Dim jig As DetectorJIG.BlockDrawJig = New AppObjects.DetectorJIG.BlockDrawJig
                    ' The jig receives both border lists, the radius, the minimum distance to
                    ' walls, ModelSpace and the hatch layer. It returns the picked point and, on
                    ' OK, exposes HatchResult, Area and MinLen for the steps below.
                    Dim resP As Autodesk.AutoCAD.EditorInput.PromptPointResult = jig.StartJig(borders, bordersIgnore, radius, det.DistMinToWall, acTA, acMSBTR, objIdHatchLayer, My.Settings.AppConfig_Tolerance)
                    If Not resP Is Nothing AndAlso
                        resP.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                        If Not jig.HatchResult Is Nothing Then
                            ' The jig's hatch is not in the database yet, so it is appended to
                            ' ModelSpace and registered with the transaction before the block is
                            ' inserted at the same picked point.
                            acMSBTR.AppendEntity(jig.HatchResult)
                            ' Add the new object to the transaction
                            acTA.AddNewlyCreatedDBObject(jig.HatchResult, True)

                            ' The block is inserted at the picked point on the detector's block
                            ' layer, with uniform scale and rotation 0.
                            Dim idBlRef = BlockRefInsert(acTA, acMSBTR, blName, resP.Value, objIdBlockLayer, New Autodesk.AutoCAD.Geometry.Scale3d(scalefactor, scalefactor, scalefactor), 0, True)

                            If Not idBlRef.IsValid Then
                                TORTERIOTools.TORTERIOMessaging.MessageAdd($"Block '{blName}' could not be inserted.",
                                                                 "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_createNewDetector")
                            Else

                                '??Je nach Band COVERAGE setzen
                                If (My.Settings.AppConfig_CoverArea_DestAtt.Trim.Length > 0 OrElse
                                    My.Settings.AppConfig_MinLenRay_DestAtt.Trim.Length > 0) Then
                                    ' The block is reopened ForWrite only when at least one target
                                    ' attribute name is configured. The values use the jig's own
                                    ' formatting helpers, AreaStr and MinLenStr.
                                    Dim acBlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = acTA.GetObject(idBlRef, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                    If My.Settings.AppConfig_CoverArea_DestAtt.Trim.Length > 0 Then BlockRefSetAttValue(acTA, acBlRef.AttributeCollection, My.Settings.AppConfig_CoverArea_DestAtt, DetectorJIG.BlockDrawJig.AreaStr(jig.Area))
                                    If My.Settings.AppConfig_MinLenRay_DestAtt.Trim.Length > 0 Then BlockRefSetAttValue(acTA, acBlRef.AttributeCollection, My.Settings.AppConfig_MinLenRay_DestAtt, DetectorJIG.BlockDrawJig.MinLenStr(jig.MinLen))
                                End If

                                ' The EED is built from the inserted block's geometry and written
                                ' together with the hatch's ObjectId, which links block and hatch.
                                ' If either step fails, nothing is committed.
                                Dim detData As AppConfigFile.DetectorType.EEDdata = AppConfigFile.DetectorType.EEDdata.createEEDFromBlRefGeom(det, acTA, idBlRef)

                                ''??Identifikation Melder über EED im Block vermerkt
                                Dim succAppObjEED As Boolean = If(detData Is Nothing,
                                                                  False,
                                                                  detData.writeEED(acTA, det, idBlRef, jig.HatchResult.ObjectId))
                                If succAppObjEED Then
                                    acTA.Commit()

                                    FlushGraphics(acDoc)
                                Else
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Error assigning object data to hatch.",
                                                                     "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_createNewDetector")
                                End If

                            End If
                        End If
                    End If
                Else
                    ' Any check above that cleared succ ends here, so this text is added after the
                    ' specific message from that check.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd($"Block '{blName}' not found in current drawing, function cancelled.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_createNewDetector")
                End If

            Catch ex As System.Exception
                ' The exception itself is not passed on, so only this generic text reaches the
                ' message list.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_createNewDetector")
            Finally
                If Not acTA Is Nothing Then
                    acTA.Dispose()
                    acTA = Nothing
                End If
                If Not acDL Is Nothing Then
                    acDL.Dispose()
                    acDL = Nothing
                End If
                ' AcSendCommandPrompt runs on every exit path, after the transaction and the lock
                ' have been released.
                TORTERIOAcConn.AcSendCommandPrompt()
            End Try

            If prevMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(prevMsgID)
        End Sub

        <CommandMethod("EldeFen_moveExistingDetector")>
        Public Shared Sub EldeFen_moveExistingDetector()
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim acDL As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim acTA As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Dim acHaRestore As Autodesk.AutoCAD.DatabaseServices.Hatch = Nothing
            Dim succ As Boolean = True

            Try
                acDoc = TORTERIOAcConn.AcadDocument_Current
                acDL = acDoc.LockDocument

                Dim sel As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = AppToolsInternal.selectMelder(acDoc)

                ' Exactly two ObjectIds are required; the code treats whichever of the two is a
                ' Hatch as the hatch and the other as the block. Any other count ends the command
                ' without a message.
                If Not sel Is Nothing AndAlso sel.Count = 2 Then

                    acTA = acDoc.Database.TransactionManager.StartTransaction

                    '!?? Melderdaten auswerten, funktion einbauen, und bei prepare anpassen oder Melder lokalisieren ...
                    '?? uns vorhandene Schlafie löschen
                    '?? die vorhandene Melderlokal selektieren und Daten festhalten
                    Dim det As AppConfigFile.DetectorType = Nothing
                    ' The detector type is read from the first selected object, whichever of the
                    ' pair that is.
                    det = AppConfigFile.DetectorType.EEDdata.getDetectorInfoFromGeom(acTA, sel(0))
                    If Not det Is Nothing Then
                        Dim acHa As Autodesk.AutoCAD.DatabaseServices.Hatch = Nothing
                        Dim acBR As Autodesk.AutoCAD.DatabaseServices.BlockReference = Nothing
                        Dim acHaLayId As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
                        Dim acBRId As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null

                        Dim acEnt0 As Autodesk.AutoCAD.DatabaseServices.DBObject = acTA.GetObject(sel(0), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                        Dim acEnt1 As Autodesk.AutoCAD.DatabaseServices.DBObject = acTA.GetObject(sel(1), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                        ' Clone copies the hatch in memory, including its layer, before the
                        ' original is erased; this clone is what gets re-added on cancel or
                        ' failure.
                        If TypeOf acEnt0 Is Autodesk.AutoCAD.DatabaseServices.Hatch Then
                            acHa = acEnt0.Clone
                            acHaLayId = acHa.LayerId

                            acEnt0.UpgradeOpen()
                            acEnt0.Erase()

                            acBR = acEnt1
                            acBRId = acBR.ObjectId
                        Else
                            acHa = acEnt1.Clone
                            acHaLayId = acHa.LayerId

                            acEnt1.UpgradeOpen()
                            acEnt1.Erase()

                            acBR = acEnt0
                            acBRId = acBR.ObjectId
                        End If

                        ' The erase is committed before the jig starts, so the old hatch is
                        ' already gone while the user picks the new position. Until the move or
                        ' the cancel is committed, the Finally puts the old hatch back.
                        acTA.Commit()
                        ' From here until a later Commit clears it, acHaRestore holds the clone,
                        ' and the Finally appends it to ModelSpace again.
                        acHaRestore = acHa

                        acTA.Dispose()
                        acTA = Nothing

                        'Flushgraphics auch da wichtig, ansonsten wird der Löschvorgang nicht gemacht?!?
                        FlushGraphics(acDoc)

                        ' alles Löschen und neu zeichnen für ein aktulisieren der Melderdaten
                        ' evtl später nur Block neu positionieren und ev. Schraffierung adaptieren, muss natürlic passen ...
                        acTA = acDoc.Database.TransactionManager.StartTransaction

                        '?Bordernamen holen
                        Dim borders As System.Collections.Generic.List(Of AppObjects.BorderItem) = Nothing
                        ' The borders are read in the new transaction, after the erase of the old
                        ' hatch has been committed.
                        If succ Then succ = getBordersCached(acDoc, acTA, My.Settings.AppConfig_WallLayerName_WORK, False, borders)
                        Dim bordersIgnore As System.Collections.Generic.List(Of AppObjects.BorderItem) = Nothing
                        If succ Then succ = getBordersCached(acDoc, acTA, My.Settings.AppConfig_WallLayerName_WORKIGNORE, True, bordersIgnore)


                        If succ Then
                            Dim acBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
                            Dim radius As Double
                            Dim jig As DetectorJIG.BlockDrawJig
                            Dim resP As Autodesk.AutoCAD.EditorInput.PromptPointResult

                            '??Wie soll die Eingabe aussehen, Art des Melders, Radius oder Punkt
                            acBTR = getModelSpace(acTA, acDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                            ' The radius comes from the elevation stored with the detector, not
                            ' from the palette text, so a moved detector keeps its elevation.
                            radius = det(det.Elev)

                            '??Meler direct selektieren + "verschieben" + "hatch anpassen" ??
                            jig = New AppObjects.DetectorJIG.BlockDrawJig
                            ' The new hatch goes on the old hatch's layer, taken from the clone.
                            resP = jig.StartJig(borders, bordersIgnore, radius, det.DistMinToWall, acTA, acBTR, acHaLayId, My.Settings.AppConfig_Tolerance)
                            If Not resP Is Nothing AndAlso
                                    resP.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                                ' On OK with no HatchResult nothing is committed, so the Finally
                                ' re-adds the old hatch.
                                If Not jig.HatchResult Is Nothing Then
                                    acBTR.AppendEntity(jig.HatchResult)
                                    acTA.AddNewlyCreatedDBObject(jig.HatchResult, True)
                                    acBR = acTA.GetObject(acBRId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                                    ' The existing block reference is moved rather than replaced,
                                    ' so the same object keeps its ObjectId.
                                    BlockRefMove(acTA, acBR, resP.Value)

                                    ' Unlike EldeFen_createNewDetector, the area here is formatted
                                    ' with Format and the configurable AppConfig_CoverArea_Format
                                    ' instead of AreaStr.
                                    If My.Settings.AppConfig_CoverArea_DestAtt.Trim.Length > 0 Then
                                        ' The format defaults to "0.00", so an area of 12.345 is
                                        ' written as "12.35".
                                        Dim formatStr As String = "0.00"
                                        If My.Settings.AppConfig_CoverArea_Format.Trim.Length > 0 Then formatStr = My.Settings.AppConfig_CoverArea_Format.Trim
                                        BlockRefSetAttValue(acTA, acBR.AttributeCollection, My.Settings.AppConfig_CoverArea_DestAtt, Format(jig.Area, formatStr))
                                    End If
                                    ' The shortest ray is rewritten too, as when the detector was placed.
                                    If My.Settings.AppConfig_MinLenRay_DestAtt.Trim.Length > 0 Then BlockRefSetAttValue(acTA, acBR.AttributeCollection, My.Settings.AppConfig_MinLenRay_DestAtt, DetectorJIG.BlockDrawJig.MinLenStr(jig.MinLen))

                                    '??Identifikation Melder über EED im Block vermerkt
                                    Dim detData As AppConfigFile.DetectorType.EEDdata = AppConfigFile.DetectorType.EEDdata.createEEDFromBlRefGeom(det, acTA, acBR.ObjectId)

                                    Dim succAppObjEED As Boolean = If(detData Is Nothing,
                                                                  False,
                                                                  detData.writeEED(acTA, det, acBR.ObjectId, jig.HatchResult.ObjectId))
                                    If succAppObjEED Then
                                        acTA.Commit()
                                        ' Clearing acHaRestore after the Commit stops the Finally
                                        ' from adding the old hatch back next to the new one.
                                        acHaRestore = Nothing

                                        FlushGraphics(acDoc)
                                    Else
                                        ' The transaction stays uncommitted, so the Finally
                                        ' disposes it, which undoes the new hatch and the move,
                                        ' and then re-adds the old hatch.
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Error assigning object data to hatch.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_createNewDetector")
                                    End If

                                End If
                            Else
                                'Methode abbrechen und Ursprungsbild antreiben
                                acBTR.AppendEntity(acHa)
                                acTA.AddNewlyCreatedDBObject(acHa, True)

                                ' On a cancelled pick the clone is re-added and committed here, so
                                ' the Finally has nothing left to restore.
                                acTA.Commit()
                                acHaRestore = Nothing

                                FlushGraphics(acDoc)
                            End If

                        End If

                    Else
                        'Unknown error
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting Detector-info from selected object, function cancelled.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_moveExistingDetector")
                    End If
                Else
                End If

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_moveExistingDetector")
            Finally
                ' The pending transaction is disposed first, which rolls back its uncommitted
                ' changes, before a separate transaction re-adds the remembered hatch.
                If Not acTA Is Nothing Then
                    acTA.Dispose()
                    acTA = Nothing
                End If
                ' acHaRestore is still set only when the erase was committed and no later Commit
                ' followed, for example after an exception, a failed border read, an empty jig
                ' result or a failed EED write.
                If Not acHaRestore Is Nothing Then
                    acTA = acDoc.Database.TransactionManager.StartTransaction
                    getModelSpace(acTA, acDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite).AppendEntity(acHaRestore)
                    acTA.AddNewlyCreatedDBObject(acHaRestore, True)
                    acTA.Commit()
                    acTA.Dispose()
                    acTA = Nothing
                    FlushGraphics(acDoc)
                End If
                If Not acDL Is Nothing Then
                    acDL.Dispose()
                    acDL = Nothing
                End If
                TORTERIOAcConn.AcSendCommandPrompt()
            End Try

            If prevMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(prevMsgID)
        End Sub

        <CommandMethod("EldeFen_eraseExistingDetector")>
        Public Shared Sub EldeFen_eraseExistingDetector()
            Dim prevMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim acDL As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim acTA As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Dim succ As Boolean = True

            Try
                acDoc = TORTERIOAcConn.AcadDocument_Current
                acDL = acDoc.LockDocument

                Dim sel As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = AppToolsInternal.selectMelder(acDoc)

                If Not sel Is Nothing AndAlso sel.Count = 2 Then
                    acTA = acDoc.Database.TransactionManager.StartTransaction

                    '?? Vorhandene Schlafie löschen
                    '?? Der Block bleibt nicht über, auch wenn ich hier als alternative den Block eintragen könnte ...
                    Dim objDBHatch As Autodesk.AutoCAD.DatabaseServices.DBObject = acTA.GetObject(sel(0), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    objDBHatch.Erase()
                    Dim objDBBlRef As Autodesk.AutoCAD.DatabaseServices.DBObject = acTA.GetObject(sel(1), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    objDBBlRef.Erase()
                    acTA.Commit()
                Else
                End If

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error.", "TORTERIO.EldeFen.AppLoad.Commands.EldeFen_moveExistingDetector")
            Finally
                If Not acTA Is Nothing Then
                    acTA.Dispose()
                    acTA = Nothing
                End If
                If Not acDL Is Nothing Then
                    acDL.Dispose()
                    acDL = Nothing
                End If
                TORTERIOAcConn.AcSendCommandPrompt()
            End Try

            If prevMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(prevMsgID)
        End Sub

        ''' <summary>
        ''' AppLoad hooks this to Application.BeginQuit, so teardown runs before AutoCAD closes;
        ''' Terminate may call myFinalize again afterwards.
        ''' </summary>
        Private Shared Sub BeginQuit(sender As Object, e As EventArgs)
            Initialize.myFinalize()
        End Sub

    End Class

End Class
