' Exposes the tool's persisted user settings as typed properties of one class. Each getter reads a
' value from My.Settings, and each setter writes a value back there. Most setters first check the
' value: strings are trimmed and must not be empty, while numbers must lie within a range. A
' rejected value opens a modal error box and leaves the stored setting unchanged. Every accepted
' write calls My.Settings.Save at once, so no separate save step exists and each edit reaches
' storage on its own.
Imports System
Imports System.ComponentModel


''' <summary>
''' The Category, DisplayName and Description attributes from System.ComponentModel group and label
''' the properties for any designer that reads them, such as a PropertyGrid; Browsable(False) hides
''' a property there, but code can still read and set it.
''' </summary>
Public Class AppConfig

    ''' <summary>
    ''' The object holds no fields of its own, so this shared instance and any instance made with
    ''' New all read and write the same My.Settings values.
    ''' </summary>
    Public Shared sharedInstance As New AppConfig()

    '------------------------------------------------------------------------------------------------------------------------------
    '-----------------------------Quellklasse mit Codestruktur--------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------------------

    Public Sub New()
    End Sub

    '01_Quelldaten
    <Browsable(False)>
    <Category("01_Quelldaten"), DisplayName("Wandlayer")>
    <Description("Layer, die Wände bzw. Raumgrenzen definieren.")>
    Public Property WallLayernames_SOURCE() As String
        Get
            ' Keyed as AppConfig_WallLayerNames_SOURCE; the plural key name differs from the
            ' singular WORK key below, so search for the exact spelling.
            Return My.Settings.AppConfig_WallLayerNames_SOURCE
        End Get
        Set(MySet As String)
            ' Unlike the other layer names, this value is neither trimmed nor checked: an empty or
            ' space-padded string is stored exactly as given.
            My.Settings.AppConfig_WallLayerNames_SOURCE = MySet
            ' Saving inside the setter means a change to several properties causes one save per
            ' property.
            My.Settings.Save()
        End Set
    End Property

    '02_Arbeitsdaten
    <Browsable(False)>
    <Category("02_Arbeitsdaten"), DisplayName("Wandlayer")>
    <Description("Layer, auf welchem eine optimierte Kopie der Raum-/Wandlayer abgelegt werden.")>
    Public Property WallLayername_WORK() As String
        Get
            ' Returns whatever is stored, even a value that the setter would now reject, because
            ' the check runs only on writes.
            Return My.Settings.AppConfig_WallLayerName_WORK
        End Get
        Set(MySet As String)
            ' Whitespace counts as empty here: "   " trims to length 0 and is rejected, while " W
            ' " passes.
            If MySet.Trim.Length = 0 Then
                showValueError("Name Wandlayer ungültig (muss zumindest ein Zeichen lang sein)")
                Exit Property
            End If
            ' The trimmed value is stored, so " W " is saved as "W" and read back without spaces.
            My.Settings.AppConfig_WallLayerName_WORK = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '02_Arbeitsdaten
    <Browsable(False)>
    <Category("02_Arbeitsdaten"), DisplayName("Wandlayer ignorieren")>
    <Description("Layer mit Linienzügen an Positionen, auf welchen ein ev. Wandlayer unwirksam sein sollte.")>
    Public Property WallLayername_WORKIGNORE() As String
        Get
            ' Reads the layer name that the setter below keeps non-empty and trimmed.
            Return My.Settings.AppConfig_WallLayerName_WORKIGNORE
        End Get
        Set(MySet As String)
            ' Same rule as the work wall layer: a blank or whitespace-only name shows a message
            ' and Exit Property skips the write and the save.
            If MySet.Trim.Length = 0 Then
                showValueError("Name 'Wandlayer ignorieren' ungültig (muss zumindest ein Zeichen lang sein)")
                Exit Property
            End If

            ' A later read returns the trimmed form, so a caller that compares with its own
            ' untrimmed input will see a difference.
            My.Settings.AppConfig_WallLayerName_WORKIGNORE = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '03_Arbeitsdaten-Meldererstellung
    <Category("03_Arbeitsdaten-Meldererstellung"), DisplayName("Skalierfaktor")>
    <Description("Skalierfaktor, der beim Einfügen des Melderblocks verwendet wird.")>
    Public Property InsertScalefactor() As Double
        Get
            ' Value written into the detector block insert; the setter keeps it strictly positive.
            Return My.Settings.AppConfig_InsertScalefactor
        End Get
        Set(MySet As Double)
            ' Zero and negative factors are rejected, so 0 fails and 0.5 is accepted; there is no
            ' upper bound.
            If MySet <= 0 Then
                showValueError("Skalierfaktor ungültig (muss > 0.0 sein)")
                Exit Property
            End If

            ' Reached only after the check, so the stored factor stays greater than zero unless it
            ' was already invalid in storage.
            My.Settings.AppConfig_InsertScalefactor = MySet
            My.Settings.Save()
        End Set
    End Property

    '03_Arbeitsdaten-Meldererstellung
    <Category("03_Arbeitsdaten-Meldererstellung"), DisplayName("Flache-Attribut")>
    <Description("Attribut des Melderblocks, in welches die Fläche der Deckung geschrieben wird.")>
    Public Property InsertAreaValueAttribute() As String
        Get
            ' The setting key is AppConfig_CoverArea_DestAtt, not a name derived from the
            ' property.
            Return My.Settings.AppConfig_CoverArea_DestAtt
        End Get
        Set(MySet As String)
            ' No empty check: "  " trims to "" and is saved, so callers must handle an empty
            ' attribute name.
            My.Settings.AppConfig_CoverArea_DestAtt = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    <Category("03_Arbeitsdaten-Meldererstellung"), DisplayName("Flachenattribut-Formatierung")>
    <Description("Formatierung für die Flächenausgabe in das Attribut des Melderblocks.")>
    Public Property InsertAreaValueFormat() As String
        Get
            ' Format string for the area value, kept under key AppConfig_CoverArea_Format.
            Return My.Settings.AppConfig_CoverArea_Format
        End Get
        Set(MySet As String)
            ' Only the outer whitespace is removed; the format text itself is not checked, so an
            ' invalid or empty format is stored as given.
            My.Settings.AppConfig_CoverArea_Format = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '03_Arbeitsdaten-Meldererstellung
    <Category("03_Arbeitsdaten-Meldererstellung"), DisplayName("Strahllänge-Attribut")>
    <Description("Attribut des Melderblocks, in welches die Strahllänge (kürzeste Länge eines Strahls von Melderposition bis Strahlende oder Abstand von Wand) der Deckung geschrieben wird.")>
    Public Property InsertMinLenValueAttribute() As String
        Get
            ' Stored under key AppConfig_MinLenRay_DestAtt.
            Return My.Settings.AppConfig_MinLenRay_DestAtt
        End Get
        Set(MySet As String)
            ' As with the area attribute, an empty name after trimming is accepted and saved.
            My.Settings.AppConfig_MinLenRay_DestAtt = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '03_Arbeitsdaten-Meldererstellung
    <Category("03_Arbeitsdaten-Meldererstellung"), DisplayName("Strahllängenattribut-Formatierung")>
    <Description("Formatierung für die Strahllängenausgabe in das Attribut des Melderblocks.")>
    Public Property InsertMinLenValueFormat() As String
        Get
            ' Format for the ray length value, under key AppConfig_MinLenRay_Format.
            Return My.Settings.AppConfig_MinLenRay_Format
        End Get
        Set(MySet As String)
            ' Trimmed and saved without further checks.
            My.Settings.AppConfig_MinLenRay_Format = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '03_MelderAbstand
    <Category("03_Arbeitsdaten-MelderAbstand"), DisplayName("Linien-Layer")>
    <Description("Layer, auf welchem die Linien erstellt werden, die den Mindestabstand zur Wand zeigen.")>
    Public Property WallDistLines_Layer() As String
        Get
            ' Layer that receives the wall distance lines; the setter keeps it non-empty.
            Return My.Settings.AppConfig_WallDistLines_Layer
        End Get
        Set(MySet As String)
            ' A blank name is refused with a message, and the previous layer name stays in effect.
            If MySet.Trim.Length = 0 Then
                showValueError("Name Linien-Layer ungültig (muss zumindest ein Zeichen lang sein)")
                Exit Property
            End If
            ' Only the trimmed name is saved.
            My.Settings.AppConfig_WallDistLines_Layer = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '03_MelderAbstand
    <Category("03_Arbeitsdaten-MelderAbstand"), DisplayName("Linien-Layerfarbe")>
    <Description("Farbe des Layers, auf welchem die Linien erstellt werden, die den Mindestabstand zur Wand zeigen.")>
    Public Property WallDistLines_LayerColor() As Short
        Get
            ' Color index for the wall distance layer, kept within 1 to 255 by the setter.
            Return My.Settings.AppConfig_WallDistLines_LayerColor
        End Get
        Set(MySet As Short)
            ' Short values 0 and 256 are rejected and 1 and 255 pass; this is the same range as
            ' the hatch color checks that are written as "< 1 OrElse > 255".
            If MySet <= 0 OrElse MySet >= 256 Then
                showValueError("Farbe Linien-Layer ungültig (muss > 0 und < 256 sein)")
                Exit Property
            End If
            ' Stored only when the index lies inside the accepted range.
            My.Settings.AppConfig_WallDistLines_LayerColor = MySet
            My.Settings.Save()
        End Set
    End Property

    '03_MelderAbstand
    <Category("03_Arbeitsdaten-MelderAbstand"), DisplayName("Linien-Layerliniestaerke")>
    <Description("Linienstärke des Layers, auf welchem die Linien erstellt werden, die den Mindestabstand zur Wand zeigen.")>
    Public Property WallDistLines_LayerLineweight() As Double
        Get
            ' Lineweight as a Double; the setter bounds it to 0.0 through 2.0.
            Return My.Settings.AppConfig_WallDistLines_LayerLineweight
        End Get
        Set(MySet As Double)
            ' Both ends are inclusive: 0.0 and 2.0 are accepted, while -0.1 and 2.01 are rejected.
            If MySet < 0.0 OrElse MySet > 2.0 Then
                showValueError("Linienstärke Linien-Layer ungültig (muss >= 0.0 und <= 2.0 sein)")
                Exit Property
            End If
            ' Written and saved only for values inside the inclusive range.
            My.Settings.AppConfig_WallDistLines_LayerLineweight = MySet
            My.Settings.Save()
        End Set
    End Property


    ''' <summary>
    ''' Although it sits after the wall distance properties, its category places it with the
    ''' detector creation settings in a grouped view.
    ''' </summary>
    <Category("03_Arbeitsdaten-Meldererstellung"), DisplayName("Schraffursegmentierung-Winkel")>
    <Description("Winkel (in Grad), für die Segmentierungsrechnung der Schraffur/Erkennung der Grenzelemente.")>
    Public Property HatchSegAngle() As Double
        Get
            ' Angle in degrees, stored under key AppConfig_Detector_HatchSegmentationAngle.
            Return My.Settings.AppConfig_Detector_HatchSegmentationAngle
        End Get
        Set(MySet As Double)
            ' Any positive angle passes, with no upper limit, so 0.0 is rejected and 720.0 is
            ' accepted.
            If MySet <= 0.0 Then
                showValueError("Schraffursegmentierung-Winkel (muss > 0.0 sein)")
                Exit Property
            End If
            ' Saved only once the angle is known to be positive.
            My.Settings.AppConfig_Detector_HatchSegmentationAngle = MySet
            My.Settings.Save()
        End Set
    End Property

    '04_Melder-STD Deckung
    <Browsable(False)>
    <Category("04_Melder-STD Deckung"), DisplayName("MelderSTD-HatchLayername")>
    <Description("Namen des Layer, auf welchem die Deckungsschraffur generiert wird")>
    Public Property DetectorSTD_HatchLayerName() As String
        Get
            ' Layer name for the STD coverage hatch, hidden from the grid by Browsable(False).
            Return My.Settings.AppConfig_DetectorSTD_HatchLayer
        End Get
        Set(MySet As String)
            ' Whitespace-only names are refused, so the stored name is never blank after a set
            ' through this property.
            If MySet.Trim.Length = 0 Then
                showValueError("MelderSTD-HatchLayername ungültig (muss zumindest ein Zeichen lang sein)")
                Exit Property
            End If
            ' The trimmed name replaces the stored one.
            My.Settings.AppConfig_DetectorSTD_HatchLayer = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '04_Melder-STD Deckung
    <Category("04_Melder-STD Deckung"), DisplayName("MelderSTD-HatchLayercolor")>
    <Description("Farbe des Layers, auf welchem die Deckungsschraffur generiert wird")>
    Public Property DetectorSTD_HatchLayerColor() As Short
        Get
            ' Color index of the STD hatch layer.
            Return My.Settings.AppConfig_DetectorSTD_HatchLayerColor
        End Get
        Set(MySet As Short)
            ' Accepts 1 through 255 inclusive, so 0 and 256 both show the error.
            If MySet < 1 OrElse MySet > 255 Then
                showValueError("MelderSTD-HatchLayercolor ungültig (muss zwischen 1 und 255 liegen)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorSTD_HatchLayerColor = MySet
            My.Settings.Save()
        End Set
    End Property

    <Category("04_Melder-STD Deckung"), DisplayName("MelderSTD-HatchLayertransparency")>
    <Description("Transparenz des Layers, auf welchem die Deckungsschraffur generiert wird")>
    Public Property DetectorSTD_HatchLayerTransparency() As Short
        Get
            ' Transparency of the STD hatch layer.
            Return My.Settings.AppConfig_DetectorSTD_HatchLayerTransparency
        End Get
        Set(MySet As Short)
            ' Both bounds are inclusive, so 0 and 90 are valid and 91 is rejected.
            If MySet < 0 OrElse MySet > 90 Then
                showValueError("MelderSTD-HatchLayertransparency ungültig (muss zwischen 0 und 90 liegen)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorSTD_HatchLayerTransparency = MySet
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' Hatch pattern name for STD coverage; only a non-empty check is made, not whether the pattern
    ''' exists.
    ''' </summary>
    <Category("04_Melder-STD Deckung"), DisplayName("MelderSTD-HatchPattern")>
    <Description("Schraffurtyp der Deckungsanzeige")>
    Public Property DetectorSTD_HatchPattern() As String
        Get
            Return My.Settings.AppConfig_DetectorSTD_HatchPattern
        End Get
        Set(MySet As String)
            ' Refuses a blank pattern name, and the previous pattern stays stored.
            If MySet.Trim.Length = 0 Then
                showValueError("MelderSTD-HatchPattern ungültig (muss zumindest ein Zeichen lang sein)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorSTD_HatchPattern = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '05_Melder-ZWB Deckung
    <Browsable(False)>
    <Category("05_Melder-ZWB Deckung"), DisplayName("MelderZWB-HatchLayername")>
    <Description("Namen des Layer, auf welchem die Deckungsschraffur generiert wird")>
    Public Property DetectorZWB_HatchLayerName() As String
        Get
            ' The ZWB group repeats the STD checks exactly and differs only in the setting keys it
            ' uses.
            Return My.Settings.AppConfig_DetectorZWB_HatchLayer
        End Get
        Set(MySet As String)
            ' Blank names are rejected with the ZWB-specific message.
            If MySet.Trim.Length = 0 Then
                showValueError("MelderZWB-HatchLayername ungültig (muss zumindest ein Zeichen lang sein)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorZWB_HatchLayer = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '05_Melder-ZWB Deckung
    <Category("05_Melder-ZWB Deckung"), DisplayName("MelderZWB-HatchLayercolor")>
    <Description("Farbe des Layers, auf welchem die Deckungsschraffur generiert wird")>
    Public Property DetectorZWB_HatchLayerColor() As Short
        Get
            ' Color index of the ZWB hatch layer.
            Return My.Settings.AppConfig_DetectorZWB_HatchLayerColor
        End Get
        Set(MySet As Short)
            ' Inclusive range from 1 to 255, as for STD.
            If MySet < 1 OrElse MySet > 255 Then
                showValueError("MelderZWB-HatchLayercolor ungültig (muss zwischen 1 und 255 liegen)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorZWB_HatchLayerColor = MySet
            My.Settings.Save()
        End Set
    End Property

    '05_Melder-ZWB Deckung
    <Category("05_Melder-ZWB Deckung"), DisplayName("MelderZWB-HatchLayertransparency")>
    <Description("Transparenz des Layers, auf welchem die Deckungsschraffur generiert wird")>
    Public Property DetectorZWB_HatchLayerTransparency() As Short
        Get
            ' Transparency of the ZWB hatch layer.
            Return My.Settings.AppConfig_DetectorZWB_HatchLayerTransparency
        End Get
        Set(MySet As Short)
            ' Accepts 0 through 90 inclusive.
            If MySet < 0 OrElse MySet > 90 Then
                showValueError("MelderZWB-HatchLayertransparency ungültig (muss zwischen 0 und 90 liegen)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorZWB_HatchLayerTransparency = MySet
            My.Settings.Save()
        End Set
    End Property

    '05_Melder-ZWB Deckung
    <Category("05_Melder-ZWB Deckung"), DisplayName("MelderZWB-HatchPattern")>
    <Description("Schraffurtyp der Deckungsanzeige")>
    Public Property DetectorZWB_HatchPattern() As String
        Get
            ' Pattern name for ZWB coverage.
            Return My.Settings.AppConfig_DetectorZWB_HatchPattern
        End Get
        Set(MySet As String)
            ' Only emptiness is checked here.
            If MySet.Trim.Length = 0 Then
                showValueError("MelderZWB-HatchPattern ungültig (muss zumindest ein Zeichen lang sein)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorZWB_HatchPattern = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '06_Melder-ZWD Deckung
    <Browsable(False)>
    <Category("06_Melder-ZWD Deckung"), DisplayName("MelderZWD-HatchLayername")>
    <Description("Namen des Layer, auf welchem die Deckungsschraffur generiert wird")>
    Public Property DetectorZWD_HatchLayerName() As String
        Get
            ' The ZWD group uses the same rules as STD and ZWB, with its own setting keys.
            Return My.Settings.AppConfig_DetectorZWD_HatchLayer
        End Get
        Set(MySet As String)
            ' A whitespace-only ZWD layer name is refused.
            If MySet.Trim.Length = 0 Then
                showValueError("MelderZWD-HatchLayername ungültig (muss zumindest ein Zeichen lang sein)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorZWD_HatchLayer = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '06_Melder-ZWD Deckung
    <Category("06_Melder-ZWD Deckung"), DisplayName("MelderZWD-HatchLayercolor")>
    <Description("Farbe des Layers, auf welchem die Deckungsschraffur generiert wird")>
    Public Property DetectorZWD_HatchLayerColor() As Short
        Get
            ' Color index of the ZWD hatch layer.
            Return My.Settings.AppConfig_DetectorZWD_HatchLayerColor
        End Get
        Set(MySet As Short)
            ' Range from 1 to 255 inclusive.
            If MySet < 1 OrElse MySet > 255 Then
                showValueError("MelderZWD-HatchLayercolor ungültig (muss zwischen 1 und 255 liegen)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorZWD_HatchLayerColor = MySet
            My.Settings.Save()
        End Set
    End Property

    '06_Melder-ZWD Deckung
    <Category("06_Melder-ZWD Deckung"), DisplayName("MelderZWD-HatchLayertransparency")>
    <Description("Transparenz des Layers, auf welchem die Deckungsschraffur generiert wird")>
    Public Property DetectorZWD_HatchLayerTransparency() As Short
        Get
            ' Transparency of the ZWD hatch layer.
            Return My.Settings.AppConfig_DetectorZWD_HatchLayerTransparency
        End Get
        Set(MySet As Short)
            ' Accepts 0 through 90 inclusive.
            If MySet < 0 OrElse MySet > 90 Then
                showValueError("MelderZWD-HatchLayertransparency ungültig (muss zwischen 0 und 90 liegen)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorZWD_HatchLayerTransparency = MySet
            My.Settings.Save()
        End Set
    End Property

    '06_Melder-ZWD Deckung
    <Category("06_Melder-ZWD Deckung"), DisplayName("MelderZWD-HatchPattern")>
    <Description("Schraffurtyp der Deckungsanzeige")>
    Public Property DetectorZWD_HatchPattern() As String
        Get
            ' Pattern name for ZWD coverage.
            Return My.Settings.AppConfig_DetectorZWD_HatchPattern
        End Get
        Set(MySet As String)
            ' Only a blank pattern is rejected.
            If MySet.Trim.Length = 0 Then
                showValueError("MelderZWD-HatchPattern ungültig (muss zumindest ein Zeichen lang sein)")
                Exit Property
            End If
            My.Settings.AppConfig_DetectorZWD_HatchPattern = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '07_Melderexport
    <Category("07_Melderexport"), DisplayName("Meldernummernattribute")>
    <Description("Attribute mit Meldernummern")>
    Public Property MLDExport_Attributenames() As String
        Get
            ' Kept as one string, so any splitting into single attribute names happens wherever
            ' the value is read.
            Return My.Settings.AppConfig_MLDExport_Attributenames
        End Get
        Set(MySet As String)
            ' Trimmed without a check, so an empty value can be stored.
            My.Settings.AppConfig_MLDExport_Attributenames = MySet.Trim
            My.Settings.Save()
        End Set
    End Property

    '07_Melderexport
    <Category("07_Melderexport"), DisplayName("Melderblockfilter")>
    <Description("Namen der Melderblöcke, die exportiert werden (Platzhalter * und ?, mehrere durch Komma getrennt)")>
    Public Property MLDExport_BlkNameFilter() As String
        Get
            ' Filter text held as one string, under key AppConfig_MLDExport_BlkNameFilter.
            Return My.Settings.AppConfig_MLDExport_BlkNameFilter
        End Get
        Set(MySet As String)
            ' Trim affects only the ends: " A*, B? " becomes "A*, B?", and the space after the
            ' comma stays.
            My.Settings.AppConfig_MLDExport_BlkNameFilter = MySet.Trim
            My.Settings.Save()
        End Set
    End Property


    '--------------------System-----------------------------------------------------------------------------------
    '--------------------System-----------------------------------------------------------------------------------
    '--------------------System-----------------------------------------------------------------------------------
    Private Sub showValueError(MsgStr As String)
        ' MsgBox is modal, so the setter waits until the user closes the message; it then returns
        ' without saving, and the caller gets no exception or return value showing the rejection.
        MsgBox(MsgStr, MsgBoxStyle.Critical, "EldeFen")
    End Sub

End Class
