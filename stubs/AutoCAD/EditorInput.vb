' Stand-in for Autodesk.AutoCAD.EditorInput: the command line (prompts read answers from Editor.Input), selection sets and jigs.

Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>
    ''' AutoCAD's PromptStatus also has values such as Error and Keyword, which this stub lacks, so
    ''' a prompt here can only end as OK, None or Cancel.
    ''' </summary>
    Public Enum PromptStatus
        OK
        None
        Cancel
    End Enum

    ''' <summary>A document's command line. Answers are lines of Input: a point "x,y[,z]", an entity handle (hex),
    ''' a nested pick "H1/H2/.../Hn" (outer block reference first); an empty line or *Cancel* cancels.</summary>
    Public NotInheritable Class Editor
        Private Shared pInput As IO.TextReader = Console.In
        Private Shared pOutput As IO.TextWriter = Console.Out
        Private Shared pAtLineStart As Boolean = True
        Private Shared pEchoInput As Boolean = True

        Private ReadOnly pDocument As Document

        Friend Sub New(document As Document)
            pDocument = document
        End Sub

        Friend Shared Property Input As IO.TextReader
            Get
                Return pInput
            End Get
            Set(value As IO.TextReader)
                pInput = value
            End Set
        End Property

        Friend Shared Property Output As IO.TextWriter
            Get
                Return pOutput
            End Get
            Set(value As IO.TextWriter)
                pOutput = value
                pAtLineStart = True
            End Set
        End Property

        ''' <summary>Whether answers are echoed to Output (not when a terminal already shows what was typed).</summary>
        Friend Shared Property EchoInput As Boolean
            Get
                Return pEchoInput
            End Get
            Set(value As Boolean)
                pEchoInput = value
            End Set
        End Property

        Friend ReadOnly Property Document As Document
            Get
                Return pDocument
            End Get
        End Property

        ''' <summary>Writes to the command line (Output), remembering whether a line was left open.</summary>
        Friend Shared Sub WriteText(text As String)
            If String.IsNullOrEmpty(text) Then Return
            pOutput.Write(text)
            pOutput.Flush()
            pAtLineStart = text.EndsWith(vbLf)
        End Sub

        ''' <summary>Ends an open line, so the next prompt starts on its own line.</summary>
        Friend Shared Sub StartLine()
            If Not pAtLineStart Then WriteText(vbNewLine)
        End Sub

        ''' <summary>Prints the prompt and reads one answer line; Nothing at the end of the input.</summary>
        Friend Shared Function ReadAnswer(prompt As String) As String
            StartLine()
            WriteText(prompt)
            Dim answer As String = pInput.ReadLine()
            If answer Is Nothing Then
                WriteText("*Cancel*" & vbNewLine)
            ElseIf pEchoInput Then
                WriteText(answer & vbNewLine)
            Else
                pAtLineStart = True
            End If
            Return answer
        End Function

        Private Shared Function IsCancel(answer As String) As Boolean
            Return answer Is Nothing OrElse answer.Trim.Equals("*Cancel*", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Reads "x,y" or "x,y,z" (invariant culture); False when the text is no point.</summary>
        Friend Shared Function TryParsePoint(text As String, ByRef point As Point3d) As Boolean
            Dim parts As String() = text.Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            Dim values(2) As Double
            For i As Integer = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, values(i)) Then Return False
            Next
            point = New Point3d(values(0), values(1), values(2))
            Return True
        End Function

        ''' <summary>The entity with that handle in db, or Nothing when there is none (or it is erased).</summary>
        Private Shared Function FindEntity(db As Database, handle As String) As Entity
            Dim id As ObjectId = db.GetObjectIdFromHandle(handle.Trim)
            If Not id.IsValid OrElse id.IsErased Then Return Nothing
            Return TryCast(id.GetObjectDirect(), Entity)
        End Function

        Private Shared Function ModelSpaceId(db As Database) As ObjectId
            Dim table As BlockTable = CType(db.BlockTableId.GetObjectDirect(), BlockTable)
            Return table(BlockTableRecord.ModelSpace)
        End Function

        ''' <summary>The database an xref block's entities live in (from the xref graph), or Nothing when unloaded.</summary>
        Private Shared Function XrefDatabase(hostDb As Database, xrefBlock As BlockTableRecord) As Database
            Dim graph As XrefGraph = hostDb.GetHostDwgXrefGraph(True)
            For i As Integer = 0 To graph.NumNodes - 1
                Dim node As XrefGraphNode = graph.GetXrefNode(i)
                If String.Equals(node.Name, xrefBlock.Name, StringComparison.OrdinalIgnoreCase) Then Return node.Database
            Next
            Return Nothing
        End Function

        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim answer As String = ReadAnswer(options.Message)
                If answer IsNot Nothing AndAlso answer.Trim.Length = 0 AndAlso options.AllowNone Then
                    Return New PromptEntityResult(PromptStatus.None, ObjectId.Null)
                End If
                If IsCancel(answer) OrElse answer.Trim.Length = 0 Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
                Dim picked As Entity = FindEntity(pDocument.Database, answer)
                ' This stub accepts only entities owned by model space, while AutoCAD lets the
                ' user pick in the current space, which may be a paper-space layout.
                If picked Is Nothing OrElse picked.OwnerId <> ModelSpaceId(pDocument.Database) Then
                    WriteText("*Invalid selection*" & vbNewLine)
                ElseIf Not options.IsAllowed(picked.GetType()) Then
                    WriteText(options.RejectMessage & vbNewLine)
                Else
                    Return New PromptEntityResult(PromptStatus.OK, picked.ObjectId)
                End If
            Loop
        End Function

        Public Function GetNestedEntity(options As PromptNestedEntityOptions) As PromptNestedEntityResult
            Do
                Dim answer As String = ReadAnswer(options.Message)
                If answer IsNot Nothing AndAlso answer.Trim.Length = 0 AndAlso options.AllowNone Then
                    Return New PromptNestedEntityResult(PromptStatus.None, ObjectId.Null, New ObjectId() {})
                End If
                If IsCancel(answer) OrElse answer.Trim.Length = 0 Then Return New PromptNestedEntityResult(PromptStatus.Cancel, ObjectId.Null, New ObjectId() {})
                Dim path As List(Of ObjectId) = ResolveNestedPick(answer)
                If path Is Nothing Then
                    WriteText("*Invalid selection*" & vbNewLine)
                Else
                    Dim containers As List(Of ObjectId) = path.GetRange(0, path.Count - 1)
                    containers.Reverse()
                    Return New PromptNestedEntityResult(PromptStatus.OK, path(path.Count - 1), containers.ToArray())
                End If
            Loop
        End Function

        ''' <summary>The ids of "H1/H2/.../Hn", outermost first, each inside the block (or attributes) of the one before;
        ''' Nothing when the path does not lead from a model-space entity down to the picked one.</summary>
        Private Function ResolveNestedPick(answer As String) As List(Of ObjectId)
            Dim db As Database = pDocument.Database
            Dim ownerId As ObjectId = ModelSpaceId(db)
            Dim outer As Entity = Nothing
            Dim path As New List(Of ObjectId)
            For Each handle As String In answer.Split("/"c)
                Dim ent As Entity = FindEntity(db, handle)
                If ent Is Nothing Then Return Nothing
                Dim isAttributeOfOuter As Boolean = outer IsNot Nothing AndAlso ent.OwnerId = outer.ObjectId
                If ent.OwnerId <> ownerId AndAlso Not isAttributeOfOuter Then Return Nothing
                path.Add(ent.ObjectId)
                outer = ent
                Dim blockRef As BlockReference = TryCast(ent, BlockReference)
                If blockRef IsNot Nothing Then
                    Dim block As BlockTableRecord = CType(blockRef.BlockTableRecord.GetObjectDirect(), BlockTableRecord)
                    If block.IsFromExternalReference Then
                        Dim xrefDb As Database = XrefDatabase(db, block)
                        If xrefDb Is Nothing Then
                            ownerId = ObjectId.Null
                        Else
                            db = xrefDb
                            ownerId = ModelSpaceId(xrefDb)
                        End If
                    Else
                        ownerId = block.ObjectId
                    End If
                Else
                    ownerId = ObjectId.Null
                End If
            Next
            Return path
        End Function

        ''' <summary>
        ''' Runs a jig as the host does: Sampler acquires the point (read from Input), WorldDraw draws the preview.
        ''' The host has drawn the jig by the time the cursor reaches a point, so WorldDraw runs also when Sampler
        ''' answers NoChange (a point equal to the jig's start).
        ''' </summary>
        Public Function Drag(jig As DrawJig) As PromptPointResult
            ' AutoCAD's Drag returns a PromptResult and calls Sampler again and again as the
            ' cursor moves. This stub calls Sampler once, ignores the SamplerStatus it returns,
            ' calls WorldDraw once, and returns the acquired point as a PromptPointResult.
            Dim prompts As New JigPrompts()
            jig.RunSampler(prompts)
            Dim acquired As PromptPointResult = prompts.LastResult
            If acquired Is Nothing OrElse acquired.Status <> PromptStatus.OK Then Return New PromptPointResult(PromptStatus.Cancel, Point3d.Origin)
            LastPreview = New GraphicsInterface.WorldDraw()
            jig.RunWorldDraw(LastPreview)
            Return New PromptPointResult(PromptStatus.OK, acquired.Value)
        End Function

        ''' <summary>What the last jig drew in its preview (for tests).</summary>
        Friend Shared Property LastPreview As GraphicsInterface.WorldDraw

        ''' <summary>The document's current view (centre, height, width, twist).</summary>
        Public Function GetCurrentView() As ViewTableRecord
            Dim view As New ViewTableRecord()
            view.CenterPoint = pDocument.ViewCenter
            view.Height = pDocument.ViewHeight
            view.Width = pDocument.ViewWidth
            view.ViewTwist = pDocument.ViewTwist
            Return view
        End Function

        Public Sub WriteMessage(message As String)
            WriteText(message)
        End Sub

        Public Sub Regen()
            ' Regen here only counts calls on the document, whereas AutoCAD regenerates the
            ' drawing.
            pDocument.RegenCount += 1
        End Sub

        Public Sub UpdateScreen()
            ' UpdateScreen here only counts calls, whereas AutoCAD redraws the screen.
            pDocument.UpdateScreenCount += 1
        End Sub
    End Class

    ''' <summary>The ids picked by a selection.</summary>
    Public NotInheritable Class SelectionSet
        Implements IDisposable

        Private pIds As ObjectId()

        Friend Sub New(ids As ObjectId())
            pIds = CType(ids.Clone(), ObjectId())
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return CType(pIds.Clone(), ObjectId())
        End Function

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return New SelectedObject(pIds(index))
            End Get
        End Property

        ''' <summary>Empties the set.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            pIds = New ObjectId() {}
        End Sub
    End Class

    Public NotInheritable Class SelectedObject
        Private ReadOnly pObjectId As ObjectId

        Friend Sub New(id As ObjectId)
            pObjectId = id
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return pObjectId
            End Get
        End Property
    End Class

    Public NotInheritable Class PromptPointResult
        Private ReadOnly pStatus As PromptStatus
        Private ReadOnly pValue As Point3d

        Friend Sub New(status As PromptStatus, value As Point3d)
            pStatus = status
            pValue = value
        End Sub

        Public ReadOnly Property Status As PromptStatus
            Get
                Return pStatus
            End Get
        End Property

        Public ReadOnly Property Value As Point3d
            Get
                Return pValue
            End Get
        End Property
    End Class

    ''' <summary>Options of GetEntity: the prompt, the allowed classes with their reject message, AllowNone.</summary>
    Public NotInheritable Class PromptEntityOptions
        Private ReadOnly pMessage As String
        Private pRejectMessage As String = "*Invalid selection*"
        Private ReadOnly pAllowed As New List(Of KeyValuePair(Of Type, Boolean))
        Private pAllowNone As Boolean

        Public Sub New(message As String)
            pMessage = message
        End Sub

        Friend ReadOnly Property Message As String
            Get
                Return pMessage
            End Get
        End Property

        Friend ReadOnly Property RejectMessage As String
            Get
                Return pRejectMessage
            End Get
        End Property

        Public Property AllowNone As Boolean
            Get
                Return pAllowNone
            End Get
            Set(value As Boolean)
                pAllowNone = value
            End Set
        End Property

        Public Sub SetRejectMessage(message As String)
            pRejectMessage = message
        End Sub

        ''' <summary>Restricts picks to this class (exactMatch) or to it and its subclasses.</summary>
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            ' AutoCAD throws when AddAllowedClass is called before SetRejectMessage. This stub has
            ' no such check and falls back to its default reject message.
            pAllowed.Add(New KeyValuePair(Of Type, Boolean)(type, exactMatch))
        End Sub

        ''' <summary>True when no class was added or the type matches one of the added classes.</summary>
        Friend Function IsAllowed(type As Type) As Boolean
            If pAllowed.Count = 0 Then Return True
            Return pAllowed.Any(Function(a) If(a.Value, a.Key Is type, a.Key.IsAssignableFrom(type)))
        End Function
    End Class

    Public NotInheritable Class PromptEntityResult
        Private ReadOnly pStatus As PromptStatus
        Private ReadOnly pObjectId As ObjectId

        Friend Sub New(status As PromptStatus, id As ObjectId)
            pStatus = status
            pObjectId = id
        End Sub

        Public ReadOnly Property Status As PromptStatus
            Get
                Return pStatus
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return pObjectId
            End Get
        End Property
    End Class

    Public NotInheritable Class PromptNestedEntityOptions
        Private ReadOnly pMessage As String
        Private pAllowNone As Boolean

        Public Sub New(message As String)
            pMessage = message
        End Sub

        Friend ReadOnly Property Message As String
            Get
                Return pMessage
            End Get
        End Property

        Public Property AllowNone As Boolean
            Get
                Return pAllowNone
            End Get
            Set(value As Boolean)
                pAllowNone = value
            End Set
        End Property
    End Class

    ''' <summary>A pick inside blocks: the picked entity, and its containers from the innermost to the outermost.</summary>
    Public NotInheritable Class PromptNestedEntityResult
        ''' <summary>
        ''' AutoCAD's PromptNestedEntityResult also carries the picked point and the transform of
        ''' the nested entity. This stub keeps only the status, the id and the containers.
        ''' </summary>
        Private ReadOnly pStatus As PromptStatus
        Private ReadOnly pObjectId As ObjectId
        Private ReadOnly pContainers As ObjectId()

        Friend Sub New(status As PromptStatus, id As ObjectId, containers As ObjectId())
            pStatus = status
            pObjectId = id
            pContainers = containers
        End Sub

        Public ReadOnly Property Status As PromptStatus
            Get
                Return pStatus
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return pObjectId
            End Get
        End Property

        Public Function GetContainers() As ObjectId()
            Return CType(pContainers.Clone(), ObjectId())
        End Function
    End Class

    Public Enum SamplerStatus
        OK
        NoChange
    End Enum

    ''' <summary>A jig the editor drags: Sampler acquires input, WorldDraw draws the preview.</summary>
    Public MustInherit Class DrawJig

        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus

        Protected MustOverride Function WorldDraw(draw As GraphicsInterface.WorldDraw) As Boolean

        Friend Function RunSampler(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function

        Friend Function RunWorldDraw(draw As GraphicsInterface.WorldDraw) As Boolean
            Return WorldDraw(draw)
        End Function
    End Class

    ''' <summary>The input a jig's Sampler acquires; each point is read from the command line.</summary>
    Public NotInheritable Class JigPrompts
        Private pLastResult As PromptPointResult

        Friend Sub New()
        End Sub

        ''' <summary>The result of the last AcquirePoint, Nothing before the first.</summary>
        Friend ReadOnly Property LastResult As PromptPointResult
            Get
                Return pLastResult
            End Get
        End Property

        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Do
                Dim answer As String = Editor.ReadAnswer(options.Message)
                If answer Is Nothing OrElse answer.Trim.Length = 0 OrElse answer.Trim.Equals("*Cancel*", StringComparison.OrdinalIgnoreCase) Then
                    pLastResult = New PromptPointResult(PromptStatus.Cancel, options.BasePoint)
                    Return pLastResult
                End If
                Dim point As Point3d
                If Editor.TryParsePoint(answer, point) Then
                    pLastResult = New PromptPointResult(PromptStatus.OK, point)
                    Return pLastResult
                End If
                Editor.WriteText("Point or option keyword required." & vbNewLine)
            Loop
        End Function
    End Class

    Public NotInheritable Class JigPromptPointOptions
        Private ReadOnly pMessage As String
        ''' <summary>
        ''' In AutoCAD, BasePoint can be set, together with UseBasePoint. Here it is read-only and
        ''' always the origin, so a cancelled AcquirePoint reports the origin.
        ''' </summary>
        Private ReadOnly pBasePoint As Point3d = Point3d.Origin

        Public Sub New(message As String)
            pMessage = message
        End Sub

        Friend ReadOnly Property Message As String
            Get
                Return pMessage
            End Get
        End Property

        Public ReadOnly Property BasePoint As Point3d
            Get
                Return pBasePoint
            End Get
        End Property
    End Class

End Namespace
