' Stand-in for the maker's host connection (TORTERIOAcConn, AcadVersionSpecific): the running host's documents,
' command line and version, reached through the stand-in's Application.

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcConn

        Private pConnected As Boolean

        ''' <summary>True between AcConnect and AcDisConnect.</summary>
        Friend ReadOnly Property IsConnected As Boolean
            Get
                Return pConnected
            End Get
        End Property

        ''' <summary>Connects to the running host; True when its document manager is there.</summary>
        Public Function AcConnect() As Boolean
            pConnected = Core.Application.DocumentManager IsNot Nothing
            Return pConnected
        End Function

        Public Sub AcDisConnect()
            pConnected = False
        End Sub

        ''' <summary>Writes text to the command line, newLineBefore starting it on a line of its own.</summary>
        Public Sub AcSendMessage(text As String, newLineBefore As Boolean, newLineAfter As Boolean)
            If newLineBefore Then Editor.StartLine()
            Editor.WriteText(text & If(newLineAfter, vbNewLine, ""))
        End Sub

        ''' <summary>Shows a fresh command prompt.</summary>
        Public Sub AcSendCommandPrompt()
            Editor.StartLine()
            Editor.WriteText("Command: ")
        End Sub

        ''' <summary>Gives the host's main window the focus, so the command line takes the next input.</summary>
        Public Sub AcSetFocus()
            Core.Application.MainWindow.Focus()
        End Sub

        Public ReadOnly Property AcadDocument_Current As Document
            Get
                Return Core.Application.DocumentManager.MdiActiveDocument
            End Get
        End Property

        Public ReadOnly Property AcadDocEditor_Current As Editor
            Get
                Dim doc As Document = AcadDocument_Current
                Return If(doc Is Nothing, Nothing, doc.Editor)
            End Get
        End Property

        Public ReadOnly Property AcadDocDatabase_Current As Database
            Get
                Dim doc As Document = AcadDocument_Current
                Return If(doc Is Nothing, Nothing, doc.Database)
            End Get
        End Property

        Public ReadOnly Property AcadDocCOLL As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property

        ''' <summary>The host's main version as text, e.g. "24".</summary>
        Public ReadOnly Property AcadApp_VersionMain As String
            Get
                Return Core.Application.Version.Major.ToString(Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

    End Module

    ''' <summary>Host calls whose form differs between host versions.</summary>
    Public NotInheritable Class AcadVersionSpecific

        Private Sub New()
        End Sub

        Public Shared Function getAppWindowLocation(window As Autodesk.AutoCAD.Windows.Window) As System.Drawing.Point
            Return window.Location
        End Function

        ''' <summary>The document's COM-style object (Interop.AcadDocument); lateBound is the binding mode,
        ''' the stand-in has one object per document either way.</summary>
        Public Shared Function getAcadDocCOM(document As Document, lateBound As Boolean) As Object
            Return document.AcadDocument
        End Function

        ''' <summary>The open document of that file, else the file opened as a new document.</summary>
        Public Shared Function openAcadDocument(documents As DocumentCollection, path As String, isReadOnly As Boolean) As Document
            Dim fullPath As String = System.IO.Path.GetFullPath(path)
            Dim open As Document = documents.Documents.FirstOrDefault(Function(d) String.Equals(d.Name, fullPath, StringComparison.OrdinalIgnoreCase))
            If open IsNot Nothing Then Return open
            Return documents.Open(fullPath, isReadOnly)
        End Function
    End Class

End Namespace
