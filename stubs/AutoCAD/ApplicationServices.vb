' Stand-in for Autodesk.AutoCAD.ApplicationServices(.Core): the host application, its documents and their locks.

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.ApplicationServices

    ''' <summary>The host application as the add-in's UI code sees it; shares its documents with Core.Application.</summary>
    Public NotInheritable Class Application

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property

        ''' <summary>Shows the form modally, as the host does for an add-in's dialog.</summary>
        Public Shared Function ShowModalDialog(formToShow As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            ' The form is shown with no owner window, unlike AutoCAD, which makes its main window
            ' the owner of the dialog.
            Return formToShow.ShowDialog()
        End Function
    End Class

    ''' <summary>An open drawing: its Database, Editor, lock count and current view.</summary>
    Public NotInheritable Class Document
        Private ReadOnly pDatabase As Database
        Private ReadOnly pName As String
        Private ReadOnly pIsReadOnly As Boolean
        Private ReadOnly pEditor As Editor
        Private ReadOnly pTransactionManager As TransactionManager
        Private pLockCount As Integer
        Private pRegenCount As Integer
        Private pUpdateScreenCount As Integer
        Private pFlushGraphicsCount As Integer
        Private pInterop As Interop.AcadDocument
        Private pViewCenter As New Point2d(0, 0)
        Private pViewHeight As Double = 100
        Private pViewWidth As Double = 150
        Private pViewTwist As Double = 0

        Friend Sub New(database As Database, name As String, isReadOnly As Boolean)
            If database Is Nothing Then Throw New ArgumentNullException(NameOf(database))
            pDatabase = database
            pName = name
            pIsReadOnly = isReadOnly
            pEditor = New Editor(Me)
            pTransactionManager = New TransactionManager(Me)
        End Sub

        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property

        ''' <summary>The full path of the drawing file.</summary>
        Public ReadOnly Property Name As String
            Get
                Return pName
            End Get
        End Property

        Public ReadOnly Property Editor As Editor
            Get
                Return pEditor
            End Get
        End Property

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pTransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function

        Friend ReadOnly Property IsReadOnly As Boolean
            Get
                Return pIsReadOnly
            End Get
        End Property

        ''' <summary>Locks taken with LockDocument and not yet disposed.</summary>
        Friend Property LockCount As Integer
            Get
                Return pLockCount
            End Get
            Set(value As Integer)
                pLockCount = value
            End Set
        End Property

        ''' <summary>How often the drawing was regenerated (Editor.Regen).</summary>
        Friend Property RegenCount As Integer
            Get
                Return pRegenCount
            End Get
            Set(value As Integer)
                pRegenCount = value
            End Set
        End Property

        ''' <summary>How often the screen was updated (Editor.UpdateScreen).</summary>
        Friend Property UpdateScreenCount As Integer
            Get
                Return pUpdateScreenCount
            End Get
            Set(value As Integer)
                pUpdateScreenCount = value
            End Set
        End Property

        ''' <summary>How often pending graphics were flushed (TransactionManager.FlushGraphics, Internal.Utils.FlushGraphics).</summary>
        Friend Property FlushGraphicsCount As Integer
            Get
                Return pFlushGraphicsCount
            End Get
            Set(value As Integer)
                pFlushGraphicsCount = value
            End Set
        End Property

        ''' <summary>The document's COM-style object (one per document).</summary>
        Friend ReadOnly Property AcadDocument As Interop.AcadDocument
            Get
                If pInterop Is Nothing Then pInterop = New Interop.AcadDocument()
                Return pInterop
            End Get
        End Property

        ''' <summary>Current view: centre, height, width (drawing units) and twist (radians).</summary>
        Friend Property ViewCenter As Point2d
            Get
                Return pViewCenter
            End Get
            Set(value As Point2d)
                pViewCenter = value
            End Set
        End Property

        Friend Property ViewHeight As Double
            Get
                Return pViewHeight
            End Get
            Set(value As Double)
                pViewHeight = value
            End Set
        End Property

        Friend Property ViewWidth As Double
            Get
                Return pViewWidth
            End Get
            Set(value As Double)
                pViewWidth = value
            End Set
        End Property

        Friend Property ViewTwist As Double
            Get
                Return pViewTwist
            End Get
            Set(value As Double)
                pViewTwist = value
            End Set
        End Property
    End Class

    ''' <summary>The document's transaction manager: transactions of the document's Database, and graphics flushing.</summary>
    Public NotInheritable Class TransactionManager
        Private ReadOnly pDocument As Document

        Friend Sub New(document As Document)
            pDocument = document
        End Sub

        ''' <summary>
        ''' This class cannot stand in for a DatabaseServices.TransactionManager and has no
        ''' AddNewlyCreatedDBObject, unlike AutoCAD, whose document transaction manager derives from
        ''' the database one. StartTransaction hands the call to the database's manager.
        ''' </summary>
        Public Function StartTransaction() As Transaction
            Return pDocument.Database.TransactionManager.StartTransaction()
        End Function

        Public Sub FlushGraphics()
            ' Only the call is counted and nothing is redrawn, whereas AutoCAD pushes the pending
            ' graphics to the display.
            pDocument.FlushGraphicsCount += 1
        End Sub
    End Class

    ''' <summary>A document lock; Dispose releases it (once).</summary>
    Public NotInheritable Class DocumentLock
        Implements IDisposable

        Private pDocument As Document

        Friend Sub New(document As Document)
            pDocument = document
            ' The lock is only counted, and nothing here refuses changes made without one. AutoCAD
            ' fails with eLockViolation when a document is changed without a lock from outside
            ' that document's command context.
            pDocument.LockCount += 1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If pDocument IsNot Nothing Then
                pDocument.LockCount -= 1
                pDocument = Nothing
            End If
        End Sub
    End Class

    Public NotInheritable Class DocumentCollectionEventArgs
        Inherits System.EventArgs

        Private ReadOnly pDocument As Document

        Friend Sub New(document As Document)
            pDocument = document
        End Sub

        ''' <summary>
        ''' This property is Friend here, so add-in code cannot read the document from these event
        ''' arguments. In AutoCAD the property is public.
        ''' </summary>
        Friend ReadOnly Property Document As Document
            Get
                Return pDocument
            End Get
        End Property
    End Class

    ''' <summary>The open documents; the active one is MdiActiveDocument.</summary>
    Public NotInheritable Class DocumentCollection
        Private ReadOnly pDocuments As New List(Of Document)
        Private pActive As Document

        Public Event DocumentActivated(sender As Object, e As DocumentCollectionEventArgs)

        Friend Sub New()
        End Sub

        ''' <summary>Setting it to another open document activates that one and raises DocumentActivated.</summary>
        Public Property MdiActiveDocument As Document
            Get
                Return pActive
            End Get
            Set(value As Document)
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                If Not pDocuments.Contains(value) Then Throw New ArgumentException("The document is not open.", NameOf(value))
                If value Is pActive Then Return
                pActive = value
                Database.WorkingDatabase = value.Database
                RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(value))
            End Set
        End Property

        Friend ReadOnly Property Documents As IReadOnlyList(Of Document)
            Get
                Return pDocuments.AsReadOnly()
            End Get
        End Property

        ''' <summary>The open document of that database, Nothing when none has it.</summary>
        Public Function GetDocument(database As Database) As Document
            Return pDocuments.Find(Function(d) d.Database Is database)
        End Function

        ''' <summary>Loads the drawing file as a new document and makes it the active one.</summary>
        Friend Function Open(path As String, Optional isReadOnly As Boolean = False) As Document
            Dim fullPath As String = System.IO.Path.GetFullPath(path)
            Dim db As Database = Database.Load(fullPath)
            Dim doc As New Document(db, fullPath, isReadOnly)
            pDocuments.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The host application: its documents, its main window and the quit event.</summary>
    Public NotInheritable Class Application
        Private Shared ReadOnly pDocumentManager As New DocumentCollection
        Private Shared ReadOnly pMainWindow As New Autodesk.AutoCAD.Windows.Window
        Private Shared ReadOnly pVersion As New Version(24, 0)

        Public Shared Event BeginQuit As EventHandler

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return pDocumentManager
            End Get
        End Property

        Public Shared ReadOnly Property MainWindow As Autodesk.AutoCAD.Windows.Window
            Get
                Return pMainWindow
            End Get
        End Property

        ''' <summary>The host's version (24.0, the release the add-in targets).</summary>
        Friend Shared ReadOnly Property Version As Version
            Get
                ' This is a fixed value, whereas AutoCAD reports the version of the running
                ' product.
                Return pVersion
            End Get
        End Property

        Friend Shared Sub RaiseBeginQuit()
            RaiseEvent BeginQuit(pMainWindow, System.EventArgs.Empty)
        End Sub
    End Class

End Namespace
