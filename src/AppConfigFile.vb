' Loads detector-type definitions from a worksheet of an XLSX workbook, keeps them in a
' process-wide shared instance, and links them to AutoCAD block references and hatches.
' importCfgFile checks the file name, resolves the path, checks the header cell and builds the
' instance. The constructor turns each row from row 2 on into a DetectorType and then registers
' itself as the shared instance, which the shared lookups by name or block name rely on. Each
' DetectorType keeps a reference to the worksheet, so a coverage radius for a new elevation is
' recalculated in the sheet itself; the sheet must therefore stay open until myFinalize. The
' nested EEDdata class writes a fixed sequence of extended entity data values to a block reference
' and its hatch, and reads them back by position.
Imports Autodesk.AutoCAD.Runtime
Imports System.IO.File
Imports AcDb = Autodesk.AutoCAD.DatabaseServices
Imports AcGe = Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports OfficeOpenXml

Public Class AppConfigFile

    ''' <summary>
    ''' Holds the detector types keyed by DetectorType.getKeyFromName of their name. Being a
    ''' SortedList, it yields values in key order, which fixes the order of DetectorTypeNames and of
    ''' the block-name lists.
    ''' </summary>
    Private pDetectorTypes As SortedList(Of String, AppConfigFile.DetectorType)
    ''' <summary>
    ''' Kept after construction because isValid requires it and every DetectorType recalculates its
    ''' radius in this same sheet.
    ''' </summary>
    Private pXlsSheet As ExcelWorksheet
    'some lists used buffered in memory
    Private pDetectorBlockNamesSTD As List(Of String)
    ''' <summary>
    ''' The ZWB and ZWD lists follow the same build-once caching as the STD list above.
    ''' </summary>
    Private pDetectorBlockNamesZWB As List(Of String)
    Private pDetectorBlockNamesZWD As List(Of String)

    'Singleton-Variable
    Private Shared pSharedInstance As AppConfigFile = Nothing
    'this one is only ment to be callable internally
    Friend Sub New(ByRef XlsxSheet As ExcelWorksheet)
        ' Rejects a missing sheet before any state is touched, so the existing shared instance
        ' stays in place on this failure.
        If XlsxSheet Is Nothing Then
            Throw New Exception("Error creating instance of Detectors, XLSX-Sheet not valid.")
        End If
        pDetectorTypes = New SortedList(Of String, DetectorType)

        ' Row 1 holds the header that importCfgFile checks, so data starts at row 2. Reading stops
        ' at the first row whose column A is empty or blank. Example: with names in A2..A5 and A6
        ' empty, rows 2 to 5 are read and anything below A6 is ignored.
        Dim iRow As Integer = 2
        Dim iXlsxCell As ExcelRange = XlsxSheet.Cells(iRow, 1)
        While iXlsxCell.Value IsNot Nothing AndAlso iXlsxCell.Value.ToString.Trim.Length > 0
            ' The DetectorType constructor throws when a required cell is empty or column E is not
            ' an integer. That exception leaves this loop, so one such row aborts the whole load
            ' and no shared instance is set.
            Dim iDetectorType As New DetectorType(XlsxSheet, iRow)
            ' Rows failing DetectorType.isValid, and rows whose key repeats an earlier one (names
            ' that differ only in case or surrounding spaces), are skipped with a message. The
            ' first occurrence wins.
            If iDetectorType.isValid = True AndAlso Not pDetectorTypes.ContainsKey(iDetectorType.Key) Then
                pDetectorTypes.Add(iDetectorType.Key, iDetectorType)
            Else
                TORTERIOMessaging.MessageAdd("Invalid data in XLSX-file, rowindex = " & iRow.ToString & ".", "TORTERIO.EldeFen.Detectors.New")
            End If

            iRow += 1
            iXlsxCell = XlsxSheet.Cells(iRow, 1)
        End While
        ' The sheet is stored and the shared instance replaced only after all rows were read. A
        ' previously shared instance is not finalized here.
        pXlsSheet = XlsxSheet
        'set shared instance-property
        pSharedInstance = Me
    End Sub
    ''' <summary>
    ''' Disposes the worksheet, empties the types and clears the shared instance, whichever instance
    ''' is currently shared. Afterwards isValid is False, and DetectorType objects still refer to
    ''' the disposed sheet. The cached block-name lists are kept.
    ''' </summary>
    Friend Sub myFinalize()
        If pXlsSheet IsNot Nothing Then
            Try
                ' Errors raised while disposing are swallowed so that the remaining cleanup still
                ' runs.
                pXlsSheet.Dispose()
            Catch ex As Exception
                Debug.Print("")
            End Try

            pXlsSheet = Nothing
        End If
        If pDetectorTypes IsNot Nothing Then
            pDetectorTypes.Clear()
            pDetectorTypes = Nothing
        End If
        If pSharedInstance IsNot Nothing Then
            pSharedInstance = Nothing
        End If
    End Sub

    ''' <summary>
    ''' True only while at least one row was accepted and the sheet is held.
    ''' </summary>
    Friend ReadOnly Property isValid() As Boolean
        Get
            If pDetectorTypes IsNot Nothing AndAlso pDetectorTypes.Count > 0 AndAlso pXlsSheet IsNot Nothing Then
                Return True
            End If
            'if we reach this point, result is negative
            Return False
        End Get
    End Property

    Friend ReadOnly Property DetectorTypes() As SortedList(Of String, DetectorType)
        Get
            Return pDetectorTypes
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing rather than an empty list when the instance is not valid. Otherwise it
    ''' builds a fresh list of display names in key order on each call.
    ''' </summary>
    Friend ReadOnly Property DetectorTypeNames() As List(Of String)
        Get
            Dim lDetNames As List(Of String) = Nothing
            If Me.isValid = True Then
                lDetNames = New List(Of String)
                For Each iDT As DetectorType In pDetectorTypes.Values
                    lDetNames.Add(iDT.Name)
                Next
            End If
            Return lDetNames
        End Get
    End Property

    ''' <summary>
    ''' SortedList.Item throws for an unknown key, so an unknown name is handled in the catch and
    ''' yields "". The Nothing branch only applies to a stored Nothing value.
    ''' </summary>
    Friend Function getBlockNameByDetectorType(ByVal DetectorTypeName As String) As String
        Dim osBlockName As String = ""
        Try
            Dim iDetectorData As AppConfigFile.DetectorType = pDetectorTypes.Item(AppConfigFile.DetectorType.getKeyFromName(DetectorTypeName))
            If iDetectorData IsNot Nothing Then
                osBlockName = iDetectorData.BlockName
            Else
                TORTERIOMessaging.MessageAdd("Error getting blockname for detector '" & DetectorTypeName & "'.", " TORTERIO.EldeFen.AppConfigFile.getBlockNameByDetectorType")
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error getting blockname for detector '" & DetectorTypeName & "'.", " TORTERIO.EldeFen.AppConfigFile.getBlockNameByDetectorType", ex)
            osBlockName = ""
        End Try
        Return osBlockName
    End Function

    ''' <summary>
    ''' Returns -1 when the lookup fails. Otherwise it delegates to getCovRadiusByElev, which may
    ''' write the elevation into the worksheet and recalculate.
    ''' </summary>
    Friend Function getRadiusByDetectorType(ByVal DetectorTypeName As String, ByVal Elev As Double) As Double
        Dim olRadius As Double = -1
        Try
            Dim iDetectorData As AppConfigFile.DetectorType = pDetectorTypes.Item(AppConfigFile.DetectorType.getKeyFromName(DetectorTypeName))
            If iDetectorData IsNot Nothing Then
                olRadius = iDetectorData.getCovRadiusByElev(Elev)
            Else
                TORTERIOMessaging.MessageAdd("Error getting block-layername for detector '" & DetectorTypeName & "'.", " TORTERIO.EldeFen.AppConfigFile.getRadiusByDetectorType")
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error getting coverage-radius for detector/elevation '" & DetectorTypeName & "'.", " TORTERIO.EldeFen.AppConfigFile.getRadiusByDetectorType", ex)
            olRadius = -1
        End Try
        Return olRadius
    End Function

    ''' <summary>
    ''' Returns the enum member name ("STD", "ZWB", "ZWD" or "unkown") as text, or "" on failure.
    ''' </summary>
    Friend Function getMounttypeByDetectorType(ByVal DetectorTypeName As String) As String
        Dim osMountType As String = ""
        Try
            Dim iDetectorData As AppConfigFile.DetectorType = pDetectorTypes.Item(AppConfigFile.DetectorType.getKeyFromName(DetectorTypeName))
            If iDetectorData IsNot Nothing Then
                osMountType = iDetectorData.MountType.ToString
            Else
                TORTERIOMessaging.MessageAdd("Error getting mounting type for detector '" & DetectorTypeName & "'.", " TORTERIO.EldeFen.AppConfigFile.getMounttypeByDetectorType")
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error getting mounting type for detector '" & DetectorTypeName & "'.", " TORTERIO.EldeFen.AppConfigFile.getMounttypeByDetectorType", ex)
            osMountType = ""
        End Try
        Return osMountType
    End Function

    ''' <summary>
    ''' Set by the constructor. It is Nothing before the first successful import and again after
    ''' myFinalize.
    ''' </summary>
    Friend Shared ReadOnly Property sharedInstance() As AppConfigFile
        Get
            Return pSharedInstance
        End Get
    End Property

    Friend ReadOnly Property getDetectorBlockNamesSTD() As List(Of String)
        Get
            ' The block names are collected once; the list is empty when no detector has this
            ' mount type.
            If pDetectorBlockNamesSTD Is Nothing Then
                ' The cached list object itself is returned, so changes made by a caller show up
                ' in later calls. Block names shared by several types appear once per type.
                Dim lNames As List(Of String) = New List(Of String)
                For Each iDT As DetectorType In pDetectorTypes.Values
                    If iDT.MountType = DetectorType.MountingType.STD Then
                        lNames.Add(iDT.BlockName)
                    End If
                Next
                pDetectorBlockNamesSTD = lNames
            End If
            Return pDetectorBlockNamesSTD
        End Get
    End Property

    Friend ReadOnly Property getDetectorBlockNamesZWB() As List(Of String)
        Get
            If pDetectorBlockNamesZWB Is Nothing Then
                Dim lNames As List(Of String) = New List(Of String)
                For Each iDT As DetectorType In pDetectorTypes.Values
                    If iDT.MountType = DetectorType.MountingType.ZWB Then
                        lNames.Add(iDT.BlockName)
                    End If
                Next
                pDetectorBlockNamesZWB = lNames
            End If
            Return pDetectorBlockNamesZWB
        End Get
    End Property

    Friend ReadOnly Property getDetectorBlockNamesZWD() As List(Of String)
        Get
            If pDetectorBlockNamesZWD Is Nothing Then
                Dim lNames As List(Of String) = New List(Of String)
                For Each iDT As DetectorType In pDetectorTypes.Values
                    If iDT.MountType = DetectorType.MountingType.ZWD Then
                        lNames.Add(iDT.BlockName)
                    End If
                Next
                pDetectorBlockNamesZWD = lNames
            End If
            Return pDetectorBlockNamesZWD
        End Get
    End Property

    ''' <summary>
    ''' Each stage runs only while iResultOk is still True. Every failure adds a message and makes
    ''' the function return Nothing instead of throwing.
    ''' </summary>
    Public Shared Function importCfgFile(ByVal FolderName As String, ByVal FileName As String) As AppConfigFile
        Dim olCfgFile As AppConfigFile = Nothing
        Dim iResultOk As Boolean = True
        Try
            If iResultOk = True Then
                ' The extension check ignores case: "plan.xlsx" passes and "plan.xls" fails.
                If FileName.ToUpper.EndsWith(".XLSX") = False Then
                    TORTERIOMessaging.MessageAdd("Incorrect filetype, XLSX needed.", "TORTERIO.EldeFen.Detectors.readCfgFile")
                    iResultOk = False
                End If
            End If

            'find file in folder
            Dim strFile As String = ""
            If iResultOk = True Then
                Dim hFolder As String = FolderName
                ' The folder is first tried as given. Only when that misses and FolderName begins
                ' with "..\" or ".\" is it resolved against the application directory.
                If My.Computer.FileSystem.FileExists(AppToolsInternal.combinePathFile(FolderName, FileName)) = True Then
                    strFile = AppToolsInternal.combinePathFile(FolderName, FileName)
                Else
                    If FolderName.StartsWith("..\") OrElse FolderName.StartsWith(".\") Then
                        hFolder = AppToolsInternal.combinePathFolder(My.Application.Info.DirectoryPath, FolderName)
                        If My.Computer.FileSystem.FileExists(AppToolsInternal.combinePathFile(hFolder, FileName)) = True Then
                            strFile = AppToolsInternal.combinePathFile(hFolder, FileName)
                        End If
                    End If
                End If
                ' strFile is still "" when neither location had the file, so this single check
                ' covers both misses.
                If My.Computer.FileSystem.FileExists(strFile) = False Then
                    TORTERIOMessaging.MessageAdd("Incorrect file '" & FileName & "', file does not exist.", "TORTERIO.EldeFen.Detectors.readCfgFile")
                    iResultOk = False
                End If
            End If
            Dim oXlsxSheet As ExcelWorksheet = Nothing
            If iResultOk = True Then
                Dim iFileInfoXlsx As New IO.FileInfo(strFile)
                ' On success the package is not disposed, because the returned worksheet belongs
                ' to it and stays in use by the instance and its detector types.
                Dim iXlsxPackage As New ExcelPackage(iFileInfoXlsx)
                oXlsxSheet = iXlsxPackage.Workbook.Worksheets(1)
                If oXlsxSheet Is Nothing Then
                    TORTERIOMessaging.MessageAdd("Error reading file '" & FileName & "', sheet(0) not accessible.", "TORTERIO.EldeFen.Detectors.readCfgFile")
                    iResultOk = False
                Else
                    ' Cell A1 must read "BEZ" in any case. An empty A1 makes Value Nothing, so
                    ' ToString throws and the outer catch returns Nothing.
                    If oXlsxSheet.Cells(1, 1).Value.ToString.ToUpper = "BEZ" Then
                        'this is possibly a valid file
                    Else
                        TORTERIOMessaging.MessageAdd("Incorrect file '" & FileName & "', sheet(0) does not contain valid data.", "TORTERIO.EldeFen.Detectors.readCfgFile")
                        iResultOk = False
                    End If
                End If
                ' A rejected workbook is released here; an accepted one stays open for its sheet.
                If iResultOk = False Then iXlsxPackage.Dispose()
            End If

            If iResultOk = True Then
                Try
                    ' On success the constructor has already set the shared instance. If it
                    ' throws, olCfgFile stays Nothing.
                    olCfgFile = New AppConfigFile(oXlsxSheet)
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Unknown error creating Detectors-instance from file '" & FileName & "'.", "TORTERIO.EldeFen.Detectors.readCfgFile", ex)
                    If olCfgFile IsNot Nothing Then olCfgFile = Nothing
                End Try
            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Unknown error opening file '" & FileName & "', file does not exist.", "TORTERIO.EldeFen.Detectors.readCfgFile", ex)
            If olCfgFile IsNot Nothing Then olCfgFile = Nothing
        End Try
        Return olCfgFile
    End Function

    ''' <summary>
    ''' Works on the shared instance and normalizes the name the same way as the keys, so " smoke "
    ''' finds a type named "Smoke". The DetectorType object itself is returned, so elevation changes
    ''' made through it are seen by every other caller.
    ''' </summary>
    Public Shared Function getDetectorByName(ByVal DetectorName As String) As DetectorType
        Dim olDetector As DetectorType = Nothing
        If sharedInstance IsNot Nothing AndAlso sharedInstance.isValid Then
            Dim iKey As String = AppConfigFile.DetectorType.getKeyFromName(DetectorName)
            If sharedInstance.DetectorTypes.ContainsKey(iKey) = True Then
                olDetector = sharedInstance.DetectorTypes.Item(iKey)
            Else
                TORTERIOMessaging.MessageAdd("Error getting Detector by Detectorname, name '" & DetectorName & "' does not exist.", "TORTERIO.EldeFen.AppConfigFile.getDetectorByName")
            End If
        Else
            TORTERIOMessaging.MessageAdd("Error getting Detector by Detectorname, ConfigFile not imported/evaluated.", "TORTERIO.EldeFen.AppConfigFile.getDetectorByName")
        End If
        Return olDetector
    End Function
    ''' <summary>
    ''' Performs a linear search that ignores case and trims only the argument; stored block names
    ''' were trimmed at load. When several types share a block name, the first in key order wins. A
    ''' miss returns Nothing without a message.
    ''' </summary>
    Public Shared Function getDetectorByBlockName(ByVal BlockName As String) As DetectorType
        Dim olDetector As DetectorType = Nothing
        Dim iBlockname As String = BlockName.Trim.ToUpper
        If sharedInstance IsNot Nothing AndAlso sharedInstance.isValid Then
            For Each iDT As DetectorType In sharedInstance.DetectorTypes.Values
                If iDT.BlockName.ToUpper = iBlockname Then
                    olDetector = iDT
                    Exit For
                End If
            Next
        Else
            TORTERIOMessaging.MessageAdd("Error getting Detector by Blockname, ConfigFile not imported/evaluated.", "TORTERIO.EldeFen.AppConfigFile.getDetectorByBlockName")
        End If
        Return olDetector
    End Function

    ''' <summary>
    ''' Stands for one worksheet row. A is the name, B the mount type, C the block name, D the block
    ''' layer, E the coverage flag, F the default radius, G the radius for the elevation, H the
    ''' elevation and J the minimum wall distance.
    ''' </summary>
    Public Class DetectorType
        Private pXlsxSheet As ExcelWorksheet = Nothing
        Private pXlsxRow As Integer = -1
        Private pName As String = ""
        Private pBlockName As String = " "
        Private pBlockLayerName As String = ""
        Private pHasCoverage As Boolean = False
        ''' <summary>
        ''' A value of -1 stays in place for fields the constructor does not read, such as the
        ''' coverage values of a row whose column E is 0.
        ''' </summary>
        Private pCovRadiusDefault As Double = -1
        Private pCovRadiusByElev As Double = -1
        Private pCovElev As Double = -1
        Private pCovElevDefault As Double = -1
        Private pDistMinToWall As Double = -1
        Private pMountType As DetectorType.MountingType = DetectorType.MountingType.STD

        Public Sub New(ByRef XlsxSheet As ExcelWorksheet, Row As Integer)
            pXlsxSheet = XlsxSheet
            pXlsxRow = Row
            ' Each read calls Value.ToString, so an empty cell in A to E, in F to H when coverage
            ' is on, or in J throws a NullReferenceException.
            pName = pXlsxSheet.Cells(Row, 1).Value.ToString.Trim
            ' Unrecognized text maps to unkown. Such a type is in none of the block-name lists,
            ' and createHatchLayer then uses its initial empty layer name.
            Dim fMountType As String = pXlsxSheet.Cells(Row, 2).Value.ToString.ToUpper.Trim
            Select Case fMountType
                Case "STD"
                    pMountType = DetectorType.MountingType.STD
                Case "ZWB"
                    pMountType = DetectorType.MountingType.ZWB
                Case "ZWD"
                    pMountType = DetectorType.MountingType.ZWD
                Case Else
                    pMountType = DetectorType.MountingType.unkown
            End Select
            pBlockName = pXlsxSheet.Cells(Row, 3).Value.ToString.Trim
            pBlockLayerName = pXlsxSheet.Cells(Row, 4).Value.ToString.Trim
            ' Integer.Parse means "1" or "2" gives True and "0" gives False, while "1,0" or "yes"
            ' throws.
            pHasCoverage = Integer.Parse(pXlsxSheet.Cells(Row, 5).Value.ToString) <> 0
            If pHasCoverage = True Then
                ' Val reads only a leading number with "." as decimal separator, whatever the
                ' culture, so commas are replaced first. "7,5" becomes 7.5, "7,5 m" also gives
                ' 7.5, and text with no leading digits gives 0.
                pCovRadiusDefault = Val(pXlsxSheet.Cells(Row, 6).Value.ToString.Replace(",", "."))
                pCovRadiusByElev = Val(pXlsxSheet.Cells(Row, 7).Value.ToString.Replace(",", "."))
                pCovElev = Val(pXlsxSheet.Cells(Row, 8).Value.ToString.Replace(",", "."))
            End If
            ' The wall distance is read whether or not the row has coverage.
            pDistMinToWall = Val(pXlsxSheet.Cells(Row, 10).Value.ToString.Replace(",", "."))
        End Sub

        'property to get coverage-radius for given elev (double) provided by shared instance of AppConfig-file
        Default Public ReadOnly Property getCovRadiusByElev(ByVal Elev As Double, Optional ByVal reCache As Boolean = False) As Double
            Get
                ' Recalculates only when the elevation differs exactly from the last one or
                ' reCache is set. hasCoverage is not checked. A positive elevation is written to
                ' H, G is recalculated by EPPlus and its value read. Zero or less falls back to
                ' the F value but still stores the elevation. Example: with last elevation 2.5,
                ' passing 3.0 writes 3.0 to H and caches G's new result, and a second call with
                ' 3.0 returns that cached value without touching the sheet.
                getCovRadiusByElev = pCovRadiusByElev
                If reCache OrElse Not Elev = pCovElev Then
                    pCovElev = Elev
                    If pCovElev > 0 Then
                        pXlsxSheet.Cells(pXlsxRow, 8).Value = pCovElev
                        pXlsxSheet.Cells(pXlsxRow, 7).Calculate()
                        pCovRadiusByElev = Val(pXlsxSheet.Cells(pXlsxRow, 7).Value.ToString.Replace(",", "."))
                    Else
                        pCovRadiusByElev = pCovRadiusDefault
                    End If
                End If
                Return pCovRadiusByElev
            End Get
        End Property

        ''' <summary>
        ''' Checks only that the name and block name are not blank. Mount type and numeric columns
        ''' are not checked.
        ''' </summary>
        Public ReadOnly Property isValid() As Boolean
            Get
                If pName.Trim.Length = 0 OrElse pBlockName.Trim.Length = 0 Then Return False
                'if not returned already false at this point
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Uses the same normalization as lookups, so the dictionary key and searches by name
        ''' always agree.
        ''' </summary>
        Public ReadOnly Property Key() As String
            Get
                Return getKeyFromName(pName)
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return pName
            End Get
        End Property
        Public ReadOnly Property BlockName() As String
            Get
                Return pBlockName
            End Get
        End Property
        Public ReadOnly Property MountType() As MountingType
            Get
                Return pMountType
            End Get
        End Property
        Public ReadOnly Property ElevDefault() As Double
            Get
                Return pCovElevDefault
            End Get
        End Property
        ''' <summary>
        ''' Holds the elevation last passed to getCovRadiusByElev, or column H from load, or the
        ''' value set by getDetectorInfoFromGeom.
        ''' </summary>
        Public ReadOnly Property Elev() As Double
            Get
                Return pCovElev
            End Get
        End Property
        Public ReadOnly Property DistMinToWall() As Double
            Get
                Return pDistMinToWall
            End Get
        End Property
        Public ReadOnly Property hasCoverage() As Boolean
            Get
                Return pHasCoverage
            End Get
        End Property

        ''' <summary>
        ''' Takes layer name, color and transparency from application settings per mount type. For
        ''' unkown the initial values (empty name, color 1, transparency 50) are passed on
        ''' unchanged.
        ''' </summary>
        Public Function createHatchLayer(ByRef DB As AcDb.Database, ByRef TrAct As AcDb.Transaction) As AcDb.ObjectId
            Dim osLayer As AcDb.ObjectId = AcDb.ObjectId.Null
            Dim iLayerName As String = ""
            Dim iColor As Short = 1
            Dim iTransparency As Int16 = 50
            Select Case pMountType
                Case DetectorType.MountingType.STD
                    iLayerName = My.Settings.AppConfig_DetectorSTD_HatchLayer
                    iColor = My.Settings.AppConfig_DetectorSTD_HatchLayerColor
                    iTransparency = My.Settings.AppConfig_DetectorSTD_HatchLayerTransparency
                Case DetectorType.MountingType.ZWB
                    iLayerName = My.Settings.AppConfig_DetectorZWB_HatchLayer
                    iColor = My.Settings.AppConfig_DetectorZWB_HatchLayerColor
                    iTransparency = My.Settings.AppConfig_DetectorZWB_HatchLayerTransparency
                Case DetectorType.MountingType.ZWD
                    iLayerName = My.Settings.AppConfig_DetectorZWD_HatchLayer
                    iColor = My.Settings.AppConfig_DetectorZWD_HatchLayerColor
                    iTransparency = My.Settings.AppConfig_DetectorZWD_HatchLayerTransparency
            End Select
            osLayer = TORTERIOAcTools.createLayer(TrAct, DB, iLayerName, iColor, -1, 0, "", True, True, iTransparency)
            Return osLayer
        End Function

        ''' <summary>
        ''' Creates the layer named in column D with color 7 and transparency 0, whatever the mount
        ''' type.
        ''' </summary>
        Public Function createBlockLayer(ByRef DB As AcDb.Database, ByRef TrAct As AcDb.Transaction) As AcDb.ObjectId
            Dim osLayer As AcDb.ObjectId = AcDb.ObjectId.Null
            osLayer = TORTERIOAcTools.createLayer(TrAct, DB, pBlockLayerName, 7, -1, 0, "", True, True, 0)
            Return osLayer
        End Function

        ''' <summary>
        ''' Trims and upper-cases the name. A Nothing argument throws.
        ''' </summary>
        Public Shared Function getKeyFromName(ByVal DetectorName As String) As String
            Return DetectorName.ToUpper.Trim
        End Function

        ''' <summary>
        ''' Writes and reads extended entity data by position: 0 app name, 1 ID, 2 detector name, 3
        ''' block name, 4 to 6 insertion X/Y/Z, 7 elevation. writeEED and createEEDdataItemFromEED
        ''' must change together.
        ''' </summary>
        Public Class EEDdata
            Private pID As String = ""
            Private pMelderName As String = ""
            Private pBlockName As String = ""
            Private pBlockInsX As Double
            Private pBlockInsY As Double
            Private pBlockInsZ As Double
            Private pElev As Double

            Public Sub New()
            End Sub
            Public Sub New(ByVal ID As String, ByVal MelderName As String, ByVal BlockName As String, ByVal InsX As Double, ByVal InsY As Double, ByVal InsZ As Double, ByVal Elev As Double)
                pID = ID
                pMelderName = MelderName
                pBlockName = BlockName
                pBlockInsX = InsX
                pBlockInsY = InsY
                pBlockInsZ = InsZ
                pElev = Elev
            End Sub
            ''' <summary>
            ''' Assigns the same buffer to the block reference and the hatch, so both carry the same
            ''' ID. The ID is made on first write from the current time to ten-thousandths of a
            ''' second plus the hex block handle; handle 0x2A5 ends it in "_2A5". It is kept in pID
            ''' so later writes reuse it.
            ''' </summary>
            Public Function writeEED(ByRef TrAct As AcDb.Transaction, ByRef Detector As AppConfigFile.DetectorType, ByRef BlRefID As AcDb.ObjectId, ByRef HatchID As AcDb.ObjectId) As Boolean
                writeEED = True
                Dim AcBlockref As AcDb.BlockReference = Nothing
                Dim AcHatch As AcDb.Hatch = Nothing
                Dim AcResult As AcDb.ResultBuffer = Nothing
                Try
                    ' Both objects are opened for write inside the caller's transaction. Any
                    ' failure here, such as an id of another object type, goes to the catch below.
                    AcBlockref = TrAct.GetObject(BlRefID, AcDb.OpenMode.ForWrite) : AcHatch = TrAct.GetObject(HatchID, AcDb.OpenMode.ForWrite)
                    If AcBlockref IsNot Nothing AndAlso AcHatch IsNot Nothing Then
                        If pID = "" Then
                            pID = Format(Now(), "yyyyMMddHHmmssffff") & "_" & Hex(AcBlockref.Handle.Value).ToString
                        End If
                        AcResult = New AcDb.ResultBuffer
                        AcResult.Add(New AcDb.TypedValue(AcDb.DxfCode.ExtendedDataRegAppName, My.Settings.AppConfig_EEDAppName_MelderHatch))
                        AcResult.Add(New AcDb.TypedValue(AcDb.DxfCode.ExtendedDataAsciiString, pID))
                        AcResult.Add(New AcDb.TypedValue(AcDb.DxfCode.ExtendedDataAsciiString, pMelderName))
                        AcResult.Add(New AcDb.TypedValue(AcDb.DxfCode.ExtendedDataAsciiString, pBlockName))
                        AcResult.Add(New AcDb.TypedValue(AcDb.DxfCode.ExtendedDataReal, pBlockInsX))
                        AcResult.Add(New AcDb.TypedValue(AcDb.DxfCode.ExtendedDataReal, pBlockInsY))
                        AcResult.Add(New AcDb.TypedValue(AcDb.DxfCode.ExtendedDataReal, pBlockInsZ))
                        AcResult.Add(New AcDb.TypedValue(AcDb.DxfCode.ExtendedDataReal, pElev))
                        ' Setting XData whose application name is not registered throws. The catch
                        ' registers the name and repeats this assignment.
                        AcBlockref.XData = AcResult : AcHatch.XData = AcResult
                    Else
                        If AcBlockref Is Nothing Then
                            TORTERIOMessaging.MessageAdd("Error assigning object data (blockref not available).", "TORTERIO.EldeFen.AppConfigFile.EEDdata.writeEED")
                        ElseIf AcHatch Is Nothing Then
                            TORTERIOMessaging.MessageAdd("Error assigning object data (hatch not available).", "TORTERIO.EldeFen.AppConfigFile.EEDdata.writeEED")
                        End If
                    End If

                Catch ex As Exception
                    'exception could be, that regAppName was not set up => so try to fix it
                    Try
                        ' The retry needs the buffer and both objects from the try block. If the
                        ' failure came before they existed, the retry throws and the function
                        ' returns False.
                        Dim DB As AcDb.Database
                        DB = BlRefID.Database
                        Call regEEDAppName(DB, TrAct)
                        AcBlockref.XData = AcResult : AcHatch.XData = AcResult
                    Catch ex1 As Exception
                        TORTERIOMessaging.MessageAdd("Error assigning object data.", "TORTERIO.EldeFen.AppConfigFile.EEDdata.writeEED")
                        writeEED = False
                    End Try
                End Try
            End Function
            ''' <summary>
            ''' Adds the application name to the RegAppTable only when missing and hands the new
            ''' record to the transaction, so it is committed with the caller's work. writeEED
            ''' ignores the return value.
            ''' </summary>
            Private Function regEEDAppName(ByRef DB As AcDb.Database, ByRef TrAct As AcDb.Transaction) As Boolean
                regEEDAppName = True
                Dim AcRegApp As AcDb.RegAppTableRecord = Nothing
                Try
                    Dim AcRegAppTable As AcDb.RegAppTable = TrAct.GetObject(DB.RegAppTableId, AcDb.OpenMode.ForWrite, False)
                    Dim iAppName As String = My.Settings.AppConfig_EEDAppName_MelderHatch
                    If Not AcRegAppTable.Has(iAppName) Then
                        AcRegApp = New AcDb.RegAppTableRecord
                        AcRegApp.Name = iAppName
                        AcRegAppTable.Add(AcRegApp)
                        TrAct.TransactionManager.AddNewlyCreatedDBObject(AcRegApp, True)
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Error assigning object data.", "TORTERIO.EldeFen.AppConfigFile.DetectorType.regEEDAppName")
                    regEEDAppName = False
                End Try
            End Function
            Public ReadOnly Property ID() As String
                Get
                    Return pID
                End Get
            End Property

            ''' <summary>
            ''' GetXDataForApplication returns only this application's group. At least two entries
            ''' are required. With fewer than eight, the remaining fields keep their defaults; with
            ''' a four-entry buffer, ID, name and block name are filled and coordinates and
            ''' elevation stay 0. Extra entries are ignored, and a non-numeric value at positions 4
            ''' to 7 makes CDbl throw, returning Nothing.
            ''' </summary>
            Public Shared Function createEEDdataItemFromEED(ByRef Ent As AcDb.Entity) As AppConfigFile.DetectorType.EEDdata
                Dim olEEDdataItem As AppConfigFile.DetectorType.EEDdata = Nothing
                Try
                    Dim iEEDdataItem As New AppConfigFile.DetectorType.EEDdata
                    Dim AcResult As AcDb.ResultBuffer = Ent.GetXDataForApplication(My.Settings.AppConfig_EEDAppName_MelderHatch)
                    If AcResult IsNot Nothing AndAlso AcResult.AsArray.GetUpperBound(0) > 0 Then
                        Dim AcValue() As AcDb.TypedValue = AcResult.AsArray
                        For ii As Integer = 0 To AcValue.GetUpperBound(0)
                            Select Case ii
                                Case 0
                                Case 1 : iEEDdataItem.pID = AcValue(ii).Value.ToString
                                Case 2 : iEEDdataItem.pMelderName = AcValue(2).Value.ToString
                                Case 3 : iEEDdataItem.pBlockName = AcValue(ii).Value.ToString
                                Case 4 : iEEDdataItem.pBlockInsX = CDbl(AcValue(ii).Value)
                                Case 5 : iEEDdataItem.pBlockInsY = CDbl(AcValue(ii).Value)
                                Case 6 : iEEDdataItem.pBlockInsZ = CDbl(AcValue(ii).Value)
                                Case 7 : iEEDdataItem.pElev = CDbl(AcValue(ii).Value)
                                Case Else
                            End Select
                        Next
                        olEEDdataItem = iEEDdataItem
                    Else
                        TORTERIOMessaging.MessageAdd("Error restoring object data from object.", "TORTERIO.EldeFen.AppConfigFile.DetectorType.EEDdata.createEEDdataItemFromEED")
                        olEEDdataItem = Nothing
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Error restoring object data from object.", "TORTERIO.EldeFen.AppConfigFile.DetectorType.EEDdata.createEEDdataItemFromEED", ex)
                    olEEDdataItem = Nothing
                End Try
                Return olEEDdataItem
            End Function
            ''' <summary>
            ''' The ID is left empty so the first writeEED generates one. The elevation is the
            ''' detector's current elevation, that is, the last one used for a radius.
            ''' </summary>
            Public Shared Function createEEDFromBlRefGeom(ByRef Detector As AppConfigFile.DetectorType, ByRef TrAct As AcDb.Transaction, ByRef BlRefID As AcDb.ObjectId) As AppConfigFile.DetectorType.EEDdata
                Dim olEEDdata As AppConfigFile.DetectorType.EEDdata = Nothing
                Try
                    Dim iBlockref As AcDb.BlockReference = TrAct.GetObject(BlRefID, AcDb.OpenMode.ForRead)
                    Dim iEEDdata As New AppConfigFile.DetectorType.EEDdata
                    iEEDdata.pID = ""
                    iEEDdata.pMelderName = Detector.Name
                    iEEDdata.pBlockName = Detector.BlockName
                    iEEDdata.pBlockInsX = iBlockref.Position.X
                    iEEDdata.pBlockInsY = iBlockref.Position.Y
                    iEEDdata.pBlockInsZ = iBlockref.Position.Z
                    iEEDdata.pElev = Detector.pCovElev
                    olEEDdata = iEEDdata

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Error creating object data.", "TORTERIO.EldeFen.AppConfigFile.DetectorType.EEDdata.createEEDFromBlRefGeom", ex)
                    olEEDdata = Nothing
                End Try
                Return olEEDdata
            End Function
            ''' <summary>
            ''' Reads the entity's data, finds the shared DetectorType by the stored block name,
            ''' then sets its elevation and recalculates. Because that object is shared, the change
            ''' affects every other user of the type. An entity without this data gives Nothing from
            ''' createEEDdataItemFromEED, so the following access throws and Nothing is returned.
            ''' </summary>
            Public Shared Function getDetectorInfoFromGeom(ByRef TrAct As AcDb.Transaction, ByRef ObjID As AcDb.ObjectId) As AppConfigFile.DetectorType
                Dim olDetector As AppConfigFile.DetectorType = Nothing
                Try
                    Dim iEnt As AcDb.Entity = TrAct.GetObject(ObjID, AcDb.OpenMode.ForRead)
                    Dim iEEDdata As AppConfigFile.DetectorType.EEDdata = Nothing
                    iEEDdata = EEDdata.createEEDdataItemFromEED(iEnt)
                    Dim iDetector As AppConfigFile.DetectorType = AppConfigFile.getDetectorByBlockName(iEEDdata.pBlockName)
                    If iDetector IsNot Nothing Then
                        iDetector.pCovElev = iEEDdata.pElev
                        ' reCache is needed because pCovElev was just set to the same value, and
                        ' the equality check would otherwise skip recalculation and keep the
                        ' radius from an earlier elevation.
                        iDetector.pCovRadiusByElev = iDetector.getCovRadiusByElev(iDetector.pCovElev, True)
                        olDetector = iDetector
                    Else
                        TORTERIOMessaging.MessageAdd("Error evaluating DetectorInfo from entitiy.", "TORTERIO.EldeFen.AppConfigFile.DetectorType.EEDdata.getDetectorFromGeom")
                    End If

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Error creating object data.", "TORTERIO.EldeFen.AppConfigFile.DetectorType.EEDdata.getDetectorFromGeom", ex)
                    olDetector = Nothing
                End Try
                Return olDetector
            End Function
        End Class

        ''' <summary>
        ''' getMounttypeByDetectorType returns these member names as text, and unkown marks any
        ''' column B value other than STD, ZWB or ZWD.
        ''' </summary>
        Public Enum MountingType As Int32
            STD = 0
            ZWB = 1
            ZWD = 2
            unkown = 3
        End Enum

    End Class

End Class
