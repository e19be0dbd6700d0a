' Stand-in for Autodesk.AutoCAD.DatabaseServices (symbol tables): blocks, layers, linetypes, registered applications.

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>A table of named records; names compare case-insensitively and enumeration skips erased records.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Private pRecordIds As List(Of ObjectId)

        Friend Sub New()
            pRecordIds = New List(Of ObjectId)
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property

        Friend Overrides Function OwnedIds() As List(Of ObjectId)
            Return pRecordIds
        End Function

        Protected Overrides Sub DeepenCopy(forClone As Boolean)
            MyBase.DeepenCopy(forClone)
            pRecordIds = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(pRecordIds))
        End Sub

        ''' <summary>The records that are not erased, in table order.</summary>
        Friend ReadOnly Property Records As List(Of SymbolTableRecord)
            Get
                Return pRecordIds.Select(Function(id) DirectCast(id.GetObjectDirect(), SymbolTableRecord)).Where(Function(r) Not r.pErased).ToList()
            End Get
        End Property

        Friend Function GetRecordId(name As String) As ObjectId
            If name Is Nothing Then Return ObjectId.Null
            For Each r As SymbolTableRecord In Records
                If String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return r.ObjectId
            Next
            Return ObjectId.Null
        End Function

        Friend Function HasName(name As String) As Boolean
            Return GetRecordId(name).IsValid
        End Function

        ''' <summary>Adds a record through the API: the table must be open for write; the add is part of the current transaction.</summary>
        Friend Function AddRecord(record As SymbolTableRecord) As ObjectId
            If record Is Nothing Then Throw New ArgumentNullException(NameOf(record))
            AssertWriteEnabled()
            ' AutoCAD reports these failures (eAlreadyInDb, eDuplicateRecordName) as
            ' Autodesk.AutoCAD.Runtime.Exception with the matching ErrorStatus. This stub throws
            ' InvalidOperationException or ArgumentException instead, with the status name only in
            ' the message text, so a catch written for the AutoCAD exception will not see them.
            If record.IsResident Then Throw New InvalidOperationException("eAlreadyInDb")
            SymbolTableRecord.ValidateName(record.Name)
            If HasName(record.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & record.Name)
            pDatabase.AddObject(record, 0, ObjectId)
            pRecordIds.Add(record.ObjectId)
            Dim tr As Transaction = Transaction.ContextFor(Me)
            If tr IsNot Nothing Then tr.RecordAdded(record)
            Return record.ObjectId
        End Function

        ''' <summary>Adds a record while a drawing is built (no transaction); handle 0 allocates one.</summary>
        Friend Function AddRecordDirect(record As SymbolTableRecord, handle As Long) As ObjectId
            If String.IsNullOrEmpty(record.Name) Then Throw New ArgumentException("A record needs a name.")
            If HasName(record.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & record.Name)
            pDatabase.AddObject(record, handle, ObjectId)
            pRecordIds.Add(record.ObjectId)
            Return record.ObjectId
        End Function

        Private Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Private pName As String = ""

        Public Property Name As String
            Get
                Return pName
            End Get
            Set(value As String)
                AssertWriteEnabled()
                ValidateName(value)
                Dim table As SymbolTable = TryCast(pOwnerId.GetObjectDirect(), SymbolTable)
                If table IsNot Nothing Then
                    Dim other As ObjectId = table.GetRecordId(value)
                    If other.IsValid AndAlso other <> ObjectId Then Throw New ArgumentException("eDuplicateRecordName: " & value)
                End If
                pName = value
            End Set
        End Property

        ''' <summary>Sets the name without checks, while a drawing is built.</summary>
        Friend Property NameDirect As String
            Get
                Return pName
            End Get
            Set(value As String)
                pName = value
            End Set
        End Property

        Friend Shared Sub ValidateName(name As String)
            If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("eInvalidInput: empty symbol name.")
            If name.IndexOfAny("<>/\"":;?*|,=`".ToCharArray()) >= 0 Then Throw New ArgumentException("eInvalidInput: invalid character in symbol name '" & name & "'.")
        End Sub
    End Class

    ''' <summary>
    ''' In AutoCAD, BlockTable inherits public Has and Add from SymbolTable. Here neither is public
    ''' on BlockTable, so outside code can only look block names up through the indexer.
    ''' </summary>
    Public NotInheritable Class BlockTable
        Inherits SymbolTable

        Friend Sub New()
            MyBase.New()
        End Sub

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim id As ObjectId = GetRecordId(key)
                ' For a missing name, AutoCAD throws Autodesk.AutoCAD.Runtime.Exception with
                ' ErrorStatus.KeyNotFound. This stub throws KeyNotFoundException instead.
                If Not id.IsValid Then Throw New KeyNotFoundException("eKeyNotFound: block '" & key & "'.")
                Return id
            End Get
        End Property
    End Class

    Public NotInheritable Class LayerTable
        Inherits SymbolTable

        Friend Sub New()
            MyBase.New()
        End Sub

        Public Function Has(key As String) As Boolean
            Return HasName(key)
        End Function

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim id As ObjectId = GetRecordId(key)
                ' This throws KeyNotFoundException rather than AutoCAD's Runtime.Exception with
                ' ErrorStatus.KeyNotFound.
                If Not id.IsValid Then Throw New KeyNotFoundException("eKeyNotFound: layer '" & key & "'.")
                Return id
            End Get
        End Property

        ''' <summary>
        ''' AutoCAD's SymbolTable.Add is public. Here Add is Friend, so only this assembly can add
        ''' layers.
        ''' </summary>
        Friend Function Add(record As LayerTableRecord) As ObjectId
            Return AddRecord(record)
        End Function
    End Class

    ''' <summary>
    ''' AutoCAD's LinetypeTable is a public class. Here it is Friend and offers only a name lookup.
    ''' </summary>
    Friend NotInheritable Class LinetypeTable
        Inherits SymbolTable

        Friend Sub New()
            MyBase.New()
        End Sub

        ''' <summary>The linetype's name as the drawing spells it; throws when the drawing has no such linetype.</summary>
        Friend Function RecordName(name As String) As String
            Dim id As ObjectId = GetRecordId(name)
            If Not id.IsValid Then Throw New ArgumentException("eKeyNotFound: linetype '" & name & "'.")
            Return DirectCast(id.GetObjectDirect(), SymbolTableRecord).Name
        End Function
    End Class

    Public NotInheritable Class RegAppTable
        Inherits SymbolTable

        Friend Sub New()
            MyBase.New()
        End Sub

        Public Function Has(key As String) As Boolean
            Return HasName(key)
        End Function

        Public Function Add(value As RegAppTableRecord) As ObjectId
            Return AddRecord(value)
        End Function
    End Class

    ''' <summary>A block definition (or *Model_Space); an xref block holds no entities but the path and Database of its drawing.</summary>
    Public NotInheritable Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Private pEntityIds As List(Of ObjectId)
        Private pOrigin As Point3d
        Private pXrefPath As String
        Private pXrefDatabase As Database
        Private pIsOverlay As Boolean

        ''' <summary>
        ''' AutoCAD's BlockTableRecord has a public constructor. Here it is Friend, so only this
        ''' assembly can create block definitions.
        ''' </summary>
        Friend Sub New()
            pEntityIds = New List(Of ObjectId)
        End Sub

        Public Shared ReadOnly Property ModelSpace As String
            Get
                Return "*Model_Space"
            End Get
        End Property

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_RECORD"
            End Get
        End Property

        Friend Overrides Function OwnedIds() As List(Of ObjectId)
            Return pEntityIds
        End Function

        Protected Overrides Sub DeepenCopy(forClone As Boolean)
            MyBase.DeepenCopy(forClone)
            pEntityIds = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(pEntityIds))
        End Sub

        ''' <summary>Block base point (the drawing format always uses the origin).</summary>
        Friend Property Origin As Point3d
            Get
                Return pOrigin
            End Get
            Set(value As Point3d)
                pOrigin = value
            End Set
        End Property

        ''' <summary>Path of the xref drawing as written in the file; Nothing for an ordinary block.</summary>
        Friend Property XrefPath As String
            Get
                Return pXrefPath
            End Get
            Set(value As String)
                pXrefPath = value
            End Set
        End Property

        ''' <summary>The xref drawing's own Database; Nothing when its file was not found.</summary>
        Friend Property XrefDatabase As Database
            Get
                Return pXrefDatabase
            End Get
            Set(value As Database)
                pXrefDatabase = value
            End Set
        End Property

        Friend Property IsOverlay As Boolean
            Get
                Return pIsOverlay
            End Get
            Set(value As Boolean)
                pIsOverlay = value
            End Set
        End Property

        ''' <summary>The entities that are not erased, in drawing order.</summary>
        Friend ReadOnly Property Entities As List(Of Entity)
            Get
                Return pEntityIds.Select(Function(id) DirectCast(id.GetObjectDirect(), Entity)).Where(Function(e) Not e.pErased).ToList()
            End Get
        End Property

        Friend ReadOnly Property AttributeDefinitions As List(Of AttributeDefinition)
            Get
                Return Entities.OfType(Of AttributeDefinition)().ToList()
            End Get
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            If entity Is Nothing Then Throw New ArgumentNullException(NameOf(entity))
            If pDatabase Is Nothing Then Throw New InvalidOperationException("eNoDatabase: the block is not in a database.")
            AssertWriteEnabled()
            If entity.IsResident Then Throw New InvalidOperationException("eAlreadyInDb")
            entity.PrepareForDatabase(pDatabase)
            pDatabase.AddObject(entity, 0, ObjectId)
            pEntityIds.Add(entity.ObjectId)
            Dim tr As Transaction = Transaction.ContextFor(Me)
            If tr IsNot Nothing Then tr.RecordAdded(entity)
            Return entity.ObjectId
        End Function

        ''' <summary>Appends while a drawing is built (no transaction); handle 0 allocates one.</summary>
        Friend Function AppendEntityDirect(entity As Entity, handle As Long) As ObjectId
            entity.PrepareForDatabase(pDatabase)
            pDatabase.AddObject(entity, handle, ObjectId)
            pEntityIds.Add(entity.ObjectId)
            Return entity.ObjectId
        End Function

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return pXrefPath IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return pXrefPath IsNot Nothing AndAlso pIsOverlay
            End Get
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return String.Equals(Name, ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        ''' <summary>
        ''' The block references (not erased) that insert this block. directOnly False adds the references of the
        ''' blocks that contain such references, and so on. All ids here are always valid, so forceValidity changes nothing.
        ''' </summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim result As New ObjectIdCollection
            If pDatabase Is Nothing Then Return result
            Dim pending As New List(Of BlockTableRecord) From {Me}
            Dim done As New HashSet(Of BlockTableRecord)
            While pending.Count > 0
                Dim target As BlockTableRecord = pending(0)
                pending.RemoveAt(0)
                If Not done.Add(target) Then Continue While
                For Each obj As DBObject In pDatabase.AllObjects.ToList()
                    Dim br As BlockReference = TryCast(obj, BlockReference)
                    If br Is Nothing OrElse br.pErased OrElse br.BlockTableRecord.GetObjectDirect() IsNot target Then Continue For
                    If Not result.Contains(br.ObjectId) Then result.Add(br.ObjectId)
                    Dim owner As BlockTableRecord = TryCast(br.OwnerId.GetObjectDirect(), BlockTableRecord)
                    If Not directOnly AndAlso owner IsNot Nothing AndAlso Not owner.IsLayout Then pending.Add(owner)
                Next
            End While
            Return result
        End Function

        Private Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class LayerTableRecord
        Inherits SymbolTableRecord

        Private pIsFrozen As Boolean
        Private pColor As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)
        Private pLineWeight As LineWeight = LineWeight.ByLineWeightDefault
        Private pLinetype As String = "Continuous"
        Private pTransparency As Colors.Transparency = Colors.Transparency.FromPercent(0)

        ''' <summary>
        ''' AutoCAD's LayerTableRecord has a public constructor. Here it is Friend, so code outside
        ''' this assembly cannot create a layer.
        ''' </summary>
        Friend Sub New()
            MyBase.New()
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYER"
            End Get
        End Property

        Public Property IsFrozen As Boolean
            Get
                Return pIsFrozen
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                pIsFrozen = value
            End Set
        End Property

        ''' <summary>Layer colour, an ACI index 1-255.</summary>
        Friend Property Color As Colors.Color
            Get
                Return pColor
            End Get
            Set(value As Colors.Color)
                AssertWriteEnabled()
                ' AutoCAD also accepts true colours and colour-book colours on a layer. This stub
                ' rejects any colour whose ACI index is outside 1-255.
                If value Is Nothing OrElse value.ColorIndex < 1 OrElse value.ColorIndex > 255 Then Throw New ArgumentException("eInvalidInput: a layer colour must be 1-255.")
                pColor = value
            End Set
        End Property

        Friend Property LineWeight As LineWeight
            Get
                Return pLineWeight
            End Get
            Set(value As LineWeight)
                AssertWriteEnabled()
                If value = LineWeight.ByLayer OrElse value = LineWeight.ByBlock OrElse Not LineWeights.IsValid(value) Then Throw New ArgumentException("eInvalidInput: invalid layer lineweight " & CInt(value).ToString() & ".")
                pLineWeight = value
            End Set
        End Property

        ''' <summary>Linetype name; it must exist in the drawing (not ByLayer/ByBlock).</summary>
        Friend Property Linetype As String
            Get
                Return pLinetype
            End Get
            Set(value As String)
                AssertWriteEnabled()
                If value Is Nothing OrElse String.Equals(value, "ByLayer", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(value, "ByBlock", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("eInvalidInput: invalid layer linetype.")
                Dim db As Database = If(pDatabase, Database.WorkingDatabase)
                If db IsNot Nothing Then value = db.LinetypeTableDirect.RecordName(value)
                pLinetype = value
            End Set
        End Property

        ''' <summary>Layer transparency (by alpha; 0-90 percent).</summary>
        Friend Property Transparency As Colors.Transparency
            Get
                Return pTransparency
            End Get
            Set(value As Colors.Transparency)
                AssertWriteEnabled()
                If Not value.IsByAlpha Then Throw New ArgumentException("eInvalidInput: a layer transparency is an alpha value.")
                pTransparency = value
            End Set
        End Property
    End Class

    Friend NotInheritable Class LinetypeTableRecord
        Inherits SymbolTableRecord

        Friend Sub New()
            MyBase.New()
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LTYPE"
            End Get
        End Property
    End Class

    Public NotInheritable Class RegAppTableRecord
        Inherits SymbolTableRecord

        Public Sub New()
            MyBase.New()
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "APPID"
            End Get
        End Property
    End Class

    ''' <summary>A view (from Editor.GetCurrentView): centre, height and width in display coordinates, and twist.</summary>
    Public NotInheritable Class ViewTableRecord
        Inherits SymbolTableRecord

        Private pCenterPoint As Point2d
        Private pHeight As Double
        Private pWidth As Double
        Private pViewTwist As Double

        Friend Sub New()
            MyBase.New()
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "VIEW"
            End Get
        End Property

        ''' <summary>
        ''' AutoCAD exposes CenterPoint, Height, Width and ViewTwist as public read-write
        ''' properties. Here CenterPoint and Width are Friend, and Height and ViewTwist can only be
        ''' set from inside this assembly.
        ''' </summary>
        Friend Property CenterPoint As Point2d
            Get
                Return pCenterPoint
            End Get
            Set(value As Point2d)
                AssertWriteEnabled()
                pCenterPoint = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return pHeight
            End Get
            Friend Set(value As Double)
                AssertWriteEnabled()
                pHeight = value
            End Set
        End Property

        Friend Property Width As Double
            Get
                Return pWidth
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                pWidth = value
            End Set
        End Property

        Public Property ViewTwist As Double
            Get
                Return pViewTwist
            End Get
            Friend Set(value As Double)
                AssertWriteEnabled()
                pViewTwist = value
            End Set
        End Property
    End Class

End Namespace
