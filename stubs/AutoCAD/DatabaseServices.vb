' Stand-in for Autodesk.AutoCAD.DatabaseServices (core): Database, transactions, ObjectId, DBObject, XData, small value types; and Runtime.RXClass.

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DxfCode
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
        ExtendedDataReal = 1040
    End Enum

    ''' <summary>A drawing: symbol tables, model space, layouts, its objects by handle and its transaction stack.</summary>
    Public NotInheritable Class Database
        Friend Const DefaultTextSize As Double = 2.5

        Private ReadOnly pObjects As New Dictionary(Of Long, DBObject)
        Private ReadOnly pReservedHandles As New HashSet(Of Long)
        Private pNextHandle As Long = 1
        Private ReadOnly pTransactions As New List(Of Transaction)
        Private ReadOnly pTransactionManager As TransactionManager
        Private ReadOnly pLayouts As New List(Of Layout)
        Private pBlockTable As BlockTable
        Private pLayerTable As LayerTable
        Private pLinetypeTable As LinetypeTable
        Private pRegAppTable As RegAppTable
        Private pFileName As String = ""

        ''' <summary>The database that commands work on when no other is given (the active document's).</summary>
        Friend Shared Property WorkingDatabase As Database

        Public Event SaveComplete(sender As Object, e As DatabaseIOEventArgs)

        ''' <summary>An empty drawing: tables, *Model_Space with its "Model" layout, layer "0", linetypes ByLayer, ByBlock, Continuous.</summary>
        Friend Sub New()
            Me.New(Nothing)
        End Sub

        ''' <summary>As New(), but the built-in objects avoid the given handles (those a drawing file assigns explicitly).</summary>
        Friend Sub New(reservedHandles As IEnumerable(Of Long))
            If reservedHandles IsNot Nothing Then pReservedHandles.UnionWith(reservedHandles)
            pTransactionManager = New TransactionManager(Me)
            pBlockTable = New BlockTable()
            AddObject(pBlockTable, 0, ObjectId.Null)
            pLayerTable = New LayerTable()
            AddObject(pLayerTable, 0, ObjectId.Null)
            pLinetypeTable = New LinetypeTable()
            AddObject(pLinetypeTable, 0, ObjectId.Null)
            pRegAppTable = New RegAppTable()
            AddObject(pRegAppTable, 0, ObjectId.Null)
            For Each ltName As String In {"ByBlock", "ByLayer", "Continuous"}
                pLinetypeTable.AddRecordDirect(New LinetypeTableRecord With {.NameDirect = ltName}, 0)
            Next
            pLayerTable.AddRecordDirect(New LayerTableRecord With {.NameDirect = "0"}, 0)
            ' Only model space and its Model layout are built. AutoCAD's default drawing also has
            ' paper space with its layouts, and further tables such as text styles and dimension
            ' styles.
            Dim modelSpace As New BlockTableRecord With {.NameDirect = BlockTableRecord.ModelSpace}
            pBlockTable.AddRecordDirect(modelSpace, 0)
            Dim modelLayout As New Layout("Model", modelSpace.ObjectId)
            AddObject(modelLayout, 0, ObjectId.Null)
            pLayouts.Add(modelLayout)
            If WorkingDatabase Is Nothing Then WorkingDatabase = Me
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pTransactionManager
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return pBlockTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return pLayerTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return pRegAppTable.ObjectId
            End Get
        End Property

        Friend ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return pLinetypeTable.ObjectId
            End Get
        End Property

        Friend ReadOnly Property BlockTableDirect As BlockTable
            Get
                Return pBlockTable
            End Get
        End Property

        Friend ReadOnly Property LayerTableDirect As LayerTable
            Get
                Return pLayerTable
            End Get
        End Property

        Friend ReadOnly Property LinetypeTableDirect As LinetypeTable
            Get
                Return pLinetypeTable
            End Get
        End Property

        Friend ReadOnly Property RegAppTableDirect As RegAppTable
            Get
                Return pRegAppTable
            End Get
        End Property

        Friend ReadOnly Property ModelSpaceDirect As BlockTableRecord
            Get
                Return DirectCast(pBlockTable.GetRecordId(BlockTableRecord.ModelSpace).GetObjectDirect(), BlockTableRecord)
            End Get
        End Property

        Friend ReadOnly Property Layouts As List(Of Layout)
            Get
                Return pLayouts
            End Get
        End Property

        Friend Property CurrentLayoutName As String = "Model"

        ''' <summary>Full path of the file this drawing was loaded from or last saved to ("" for a new drawing).</summary>
        Friend ReadOnly Property FileName As String
            Get
                Return pFileName
            End Get
        End Property

        ''' <summary>Reads a drawing file (see DrawingFile.vb); each xref file is loaded into its own Database.</summary>
        Friend Shared Function Load(path As String) As Database
            Dim db As Database = DrawingFile.Read(IO.Path.GetFullPath(path), New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase))
            If WorkingDatabase Is Nothing Then WorkingDatabase = db
            Return db
        End Function

        ''' <summary>Writes the drawing file, then raises SaveComplete with that file name.</summary>
        Friend Sub Save(path As String)
            Dim fullPath As String = IO.Path.GetFullPath(path)
            DrawingFile.Write(Me, fullPath)
            pFileName = fullPath
            RaiseEvent SaveComplete(Me, New DatabaseIOEventArgs(fullPath))
        End Sub

        Friend Sub SetFileName(path As String)
            pFileName = path
        End Sub

        ''' <summary>True while a drawing file is read into this database: objects may then be changed without a transaction.</summary>
        Friend Property IsLoading As Boolean

        ''' <summary>Gives a resident object another (free) handle.</summary>
        Friend Sub ChangeHandle(obj As DBObject, handle As Long)
            If obj.pDatabase IsNot Me Then Throw New InvalidOperationException("eWrongDatabase")
            If pObjects.ContainsKey(handle) Then Throw New InvalidOperationException("Duplicate handle " & handle.ToString("X"))
            pObjects.Remove(obj.pHandle)
            pReservedHandles.Remove(handle)
            obj.pHandle = handle
            pObjects.Add(handle, obj)
            If handle >= pNextHandle Then pNextHandle = handle + 1
        End Sub

        ''' <summary>The id of the (resident) object with this hex handle, or ObjectId.Null.</summary>
        Friend Function GetObjectIdFromHandle(hex As String) As ObjectId
            Dim value As Long
            If hex Is Nothing OrElse Not Long.TryParse(hex.Trim(), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, value) Then Return ObjectId.Null
            Dim obj As DBObject = Nothing
            If pObjects.TryGetValue(value, obj) Then Return New ObjectId(obj)
            Return ObjectId.Null
        End Function

        Friend Function AllocateHandle() As Long
            While pObjects.ContainsKey(pNextHandle) OrElse pReservedHandles.Contains(pNextHandle)
                pNextHandle += 1
            End While
            Dim result As Long = pNextHandle
            pNextHandle += 1
            Return result
        End Function

        ''' <summary>Makes obj resident with the given handle (0 = allocate one) and owner.</summary>
        Friend Sub AddObject(obj As DBObject, handle As Long, owner As ObjectId)
            If obj.pDatabase IsNot Nothing Then Throw New InvalidOperationException("eAlreadyInDb")
            If handle = 0 Then
                handle = AllocateHandle()
            ElseIf pObjects.ContainsKey(handle) Then
                Throw New InvalidOperationException("Duplicate handle " & handle.ToString("X"))
            End If
            pReservedHandles.Remove(handle)
            obj.pDatabase = Me
            obj.pHandle = handle
            obj.pOwnerId = owner
            obj.pErased = False
            obj.pRemoved = False
            pObjects.Add(handle, obj)
            If handle >= pNextHandle Then pNextHandle = handle + 1
        End Sub

        ''' <summary>Takes a newly added object out again (transaction rollback); its ids then report erased.</summary>
        Friend Sub RemoveObject(obj As DBObject)
            If obj.pDatabase IsNot Me Then Return
            Dim owner As DBObject = obj.pOwnerId.GetObjectDirect()
            If owner IsNot Nothing Then owner.RemoveOwned(New ObjectId(obj))
            pObjects.Remove(obj.pHandle)
            obj.pRemoved = True
            obj.pErased = True
        End Sub

        ''' <summary>All resident objects (erased ones included).</summary>
        Friend ReadOnly Property AllObjects As IEnumerable(Of DBObject)
            Get
                Return pObjects.Values
            End Get
        End Property

        Friend ReadOnly Property Transactions As List(Of Transaction)
            Get
                Return pTransactions
            End Get
        End Property

        ''' <summary>The innermost active transaction, or Nothing.</summary>
        Friend ReadOnly Property TopTransaction As Transaction
            Get
                If pTransactions.Count = 0 Then Return Nothing
                Return pTransactions(pTransactions.Count - 1)
            End Get
        End Property

        ''' <summary>Node 0 is this drawing; then each xref block of it, then the xrefs nested in those (IsNested).</summary>
        Public Function GetHostDwgXrefGraph(includeGhosts As Boolean) As XrefGraph
            Dim nodes As New List(Of XrefGraphNode)
            Dim hostName As String = If(pFileName = "", "", IO.Path.GetFileNameWithoutExtension(pFileName))
            nodes.Add(New XrefGraphNode(hostName, Me, False))
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim queue As New List(Of Tuple(Of Database, Boolean)) From {Tuple.Create(Me, False)}
            Dim index As Integer = 0
            While index < queue.Count
                Dim current As Database = queue(index).Item1
                Dim nested As Boolean = queue(index).Item2
                index += 1
                For Each btr As BlockTableRecord In current.pBlockTable.Records.OfType(Of BlockTableRecord)()
                    If btr.IsFromExternalReference AndAlso Not btr.pErased Then
                        If seen.Contains(btr.Name) Then Continue For
                        If btr.XrefDatabase Is Nothing AndAlso Not includeGhosts Then Continue For
                        seen.Add(btr.Name)
                        nodes.Add(New XrefGraphNode(btr.Name, btr.XrefDatabase, nested))
                        If btr.XrefDatabase IsNot Nothing AndAlso Not queue.Any(Function(q) q.Item1 Is btr.XrefDatabase) Then queue.Add(Tuple.Create(btr.XrefDatabase, True))
                    End If
                Next
            End While
            Return New XrefGraph(nodes)
        End Function
    End Class

    Public Class DatabaseIOEventArgs
        Inherits System.EventArgs

        Private ReadOnly pFileName As String

        Friend Sub New(fileName As String)
            pFileName = fileName
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return pFileName
            End Get
        End Property
    End Class

    ''' <summary>Starts transactions on a database; the transaction stack itself lives in the Database.</summary>
    Public Class TransactionManager
        Private ReadOnly pDatabase As Database

        Friend Sub New(database As Database)
            pDatabase = database
        End Sub

        Friend ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property

        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(pDatabase)
            pDatabase.Transactions.Add(tr)
            Transaction.ActiveTransactions.Add(tr)
            Return tr
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            Dim tr As Transaction = pDatabase.TopTransaction
            If tr Is Nothing Then Throw New InvalidOperationException("eNoActiveTransactions")
            tr.AddNewlyCreatedDBObject(obj, add)
        End Sub
    End Class

    ''' <summary>
    ''' Objects opened for write are snapshotted first; Dispose without Commit restores the snapshots and removes
    ''' the objects added in this transaction. Commit of a nested transaction hands its changes to the outer one.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        Friend Shared ReadOnly ActiveTransactions As New List(Of Transaction)

        Private ReadOnly pDatabase As Database
        Private pActive As Boolean = True
        Private ReadOnly pOpened As New HashSet(Of DBObject)
        Private ReadOnly pWriteOpened As New HashSet(Of DBObject)
        Private ReadOnly pSnapshotOrder As New List(Of DBObject)
        Private ReadOnly pSnapshots As New Dictionary(Of DBObject, DBObject)
        Private ReadOnly pAdded As New List(Of DBObject)
        Private ReadOnly pRegistered As New HashSet(Of DBObject)

        Friend Sub New(database As Database)
            pDatabase = database
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pDatabase.TransactionManager
            End Get
        End Property

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            AssertActive()
            Dim obj As DBObject = id.GetObjectDirect()
            If obj Is Nothing Then Throw New ArgumentException("eNullObjectId", NameOf(id))
            If obj.pRemoved Then Throw New InvalidOperationException("ePermanentlyErased")
            If obj.pErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
            pOpened.Add(obj)
            obj.pDisposed = False
            ' There is no layer-lock check here. AutoCAD refuses ForWrite on an entity of a locked
            ' layer with eOnLockedLayer unless the entity is forced open.
            If mode = OpenMode.ForWrite Then OpenForWrite(obj)
            Return obj
        End Function

        ''' <summary>Opens obj for write in this transaction, taking a snapshot for rollback the first time.</summary>
        Friend Sub OpenForWrite(obj As DBObject)
            AssertActive()
            pOpened.Add(obj)
            obj.pDisposed = False
            If pWriteOpened.Contains(obj) Then Return
            If Not pSnapshots.ContainsKey(obj) AndAlso Not pAdded.Contains(obj) Then
                pSnapshots.Add(obj, obj.Snapshot())
                pSnapshotOrder.Add(obj)
            End If
            pWriteOpened.Add(obj)
        End Sub

        Friend Function HasWriteOpened(obj As DBObject) As Boolean
            Return pWriteOpened.Contains(obj)
        End Function

        ''' <summary>Records a newly appended object; it stays only if AddNewlyCreatedDBObject registers it before Commit.</summary>
        Friend Sub RecordAdded(obj As DBObject)
            AssertActive()
            If Not pAdded.Contains(obj) Then pAdded.Add(obj)
            pOpened.Add(obj)
            pWriteOpened.Add(obj)
        End Sub

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            AssertActive()
            If obj Is Nothing Then Throw New ArgumentNullException(NameOf(obj))
            If add Then
                If obj.pDatabase Is Nothing Then Throw New InvalidOperationException("eNoDatabase: append the object to the database first.")
                If Not pAdded.Contains(obj) Then
                    For Each other As Transaction In ActiveTransactions
                        If other IsNot Me Then other.pAdded.Remove(obj)
                    Next
                    pAdded.Add(obj)
                End If
                pRegistered.Add(obj)
                pOpened.Add(obj)
                pWriteOpened.Add(obj)
            Else
                pRegistered.Remove(obj)
            End If
        End Sub

        Public Sub Commit()
            AssertActive()
            If pDatabase.TopTransaction IsNot Me Then Throw New InvalidOperationException("eInvalidInput: a nested transaction is still active.")
            For Each obj As DBObject In pAdded.ToList()
                If Not pRegistered.Contains(obj) Then
                    If obj.pDatabase IsNot Nothing Then obj.pDatabase.RemoveObject(obj)
                    pAdded.Remove(obj)
                End If
            Next
            Dim outer As Transaction = If(pDatabase.Transactions.Count > 1, pDatabase.Transactions(pDatabase.Transactions.Count - 2), Nothing)
            If outer IsNot Nothing Then
                For Each obj As DBObject In pSnapshotOrder
                    If Not outer.pSnapshots.ContainsKey(obj) AndAlso Not outer.pAdded.Contains(obj) Then
                        outer.pSnapshots.Add(obj, pSnapshots(obj))
                        outer.pSnapshotOrder.Add(obj)
                    End If
                Next
                For Each obj As DBObject In pAdded
                    If Not outer.pAdded.Contains(obj) Then outer.pAdded.Add(obj)
                    outer.pRegistered.Add(obj)
                Next
                outer.pOpened.UnionWith(pOpened)
                outer.pWriteOpened.UnionWith(pWriteOpened)
            End If
            Finish()
        End Sub

        ''' <summary>Ends the transaction; without Commit everything it added, erased or changed is rolled back.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not pActive Then Return
            While pDatabase.TopTransaction IsNot Me AndAlso pDatabase.Transactions.Contains(Me)
                pDatabase.TopTransaction.Dispose()
            End While
            For i As Integer = pSnapshotOrder.Count - 1 To 0 Step -1
                pSnapshotOrder(i).RestoreFrom(pSnapshots(pSnapshotOrder(i)))
            Next
            For i As Integer = pAdded.Count - 1 To 0 Step -1
                If pAdded(i).pDatabase IsNot Nothing Then pAdded(i).pDatabase.RemoveObject(pAdded(i))
            Next
            Finish()
        End Sub

        Private Sub Finish()
            pActive = False
            pDatabase.Transactions.Remove(Me)
            ActiveTransactions.Remove(Me)
            For Each obj As DBObject In pOpened
                If Not ActiveTransactions.Any(Function(t) t.pOpened.Contains(obj)) Then obj.pDisposed = True
            Next
        End Sub

        Private Sub AssertActive()
            If Not pActive Then Throw New InvalidOperationException("eNoActiveTransactions: the transaction has ended.")
        End Sub

        ''' <summary>The transaction in which changes to obj are to be recorded: the latest one that opened it, else its database's innermost.</summary>
        Friend Shared Function ContextFor(obj As DBObject) As Transaction
            For i As Integer = ActiveTransactions.Count - 1 To 0 Step -1
                If ActiveTransactions(i).pOpened.Contains(obj) Then Return ActiveTransactions(i)
            Next
            If obj.pDatabase IsNot Nothing Then Return obj.pDatabase.TopTransaction
            Return Nothing
        End Function
    End Class

    Public Structure Handle
        Private ReadOnly pValue As Long

        Friend Sub New(value As Long)
            pValue = value
        End Sub

        Public ReadOnly Property Value As Long
            Get
                Return pValue
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return pValue.ToString("X")
        End Function
    End Structure

    ''' <summary>Identifies a resident object; it refers to the object itself, so it stays valid for the object's lifetime.</summary>
    Public Structure ObjectId
        Private ReadOnly pObject As DBObject

        Friend Sub New(obj As DBObject)
            pObject = obj
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return pObject IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return pObject IsNot Nothing AndAlso (pObject.pErased OrElse pObject.pRemoved)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                If pObject Is Nothing Then Return Nothing
                Return pObject.pDatabase
            End Get
        End Property

        Public ReadOnly Property ObjectClass As Global.Autodesk.AutoCAD.Runtime.RXClass
            Get
                If pObject Is Nothing Then Return Nothing
                ' Each call makes a new RXClass that has no equality of its own, so two results
                ' match only by DxfName. In AutoCAD, ObjectClass is compared directly with
                ' RXClass.GetClass(type).
                Return New Global.Autodesk.AutoCAD.Runtime.RXClass(pObject.DxfName)
            End Get
        End Property

        ''' <summary>The object without a transaction (Nothing for ObjectId.Null).</summary>
        Friend Function GetObjectDirect() As DBObject
            Return pObject
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.pObject Is b.pObject
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.pObject IsNot b.pObject
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId).pObject Is pObject
        End Function

        Public Overrides Function GetHashCode() As Integer
            If pObject Is Nothing Then Return 0
            Return Global.System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(pObject)
        End Function
    End Structure

    Public Class ObjectIdCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly pIds As List(Of ObjectId)

        Public Sub New()
            pIds = New List(Of ObjectId)
        End Sub

        Public Sub New(ids As ObjectId())
            pIds = If(ids Is Nothing, New List(Of ObjectId), New List(Of ObjectId)(ids))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return pIds(index)
            End Get
        End Property

        Public Function Add(id As ObjectId) As Integer
            pIds.Add(id)
            Return pIds.Count - 1
        End Function

        ''' <summary>
        ''' This method is Friend here, while AutoCAD's ObjectIdCollection.Contains is public.
        ''' </summary>
        Friend Function Contains(id As ObjectId) As Boolean
            Return pIds.Contains(id)
        End Function

        Public Sub Clear()
            pIds.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            pIds.Clear()
        End Sub

        Private Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pIds.ToList().GetEnumerator()
        End Function
    End Class

    Public Class DBObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly pItems As List(Of DBObject)

        Public Sub New()
            pItems = New List(Of DBObject)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pItems.Count
            End Get
        End Property

        Public Function Add(value As DBObject) As Integer
            pItems.Add(value)
            Return pItems.Count - 1
        End Function

        ''' <summary>
        ''' This indexer is Friend here, while AutoCAD's DBObjectCollection has a public indexer.
        ''' </summary>
        Friend ReadOnly Property Item(index As Integer) As DBObject
            Get
                Return pItems(index)
            End Get
        End Property

        Public Sub Clear()
            pItems.Clear()
        End Sub

        ''' <summary>Releases the collection; the objects in it are not disposed.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            pItems.Clear()
        End Sub

        Private Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pItems.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Base of everything stored in a Database. Identity (database, handle, owner) is shared by all users of the
    ''' object; Clone gives a non-resident copy of the same runtime type.
    ''' </summary>
    Public MustInherit Class DBObject
        Inherits GraphicsInterface.Drawable
        Implements IDisposable

        Friend pDatabase As Database
        Friend pHandle As Long
        Friend pOwnerId As ObjectId
        Friend pErased As Boolean
        Friend pRemoved As Boolean
        Friend pDisposed As Boolean
        Private pXData As List(Of TypedValue)

        Friend MustOverride ReadOnly Property DxfName As String

        Public ReadOnly Property ObjectId As ObjectId
            Get
                If pDatabase Is Nothing Then Return ObjectId.Null
                Return New ObjectId(Me)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(pHandle)
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return pOwnerId
            End Get
        End Property

        Friend ReadOnly Property IsResident As Boolean
            Get
                Return pDatabase IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return pDisposed
            End Get
        End Property

        ''' <summary>Non-resident objects are always writable; resident ones while opened for write in an active transaction.</summary>
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                If pDatabase Is Nothing OrElse pDatabase.IsLoading Then Return True
                Return Transaction.ActiveTransactions.Any(Function(t) t.HasWriteOpened(Me))
            End Get
        End Property

        ''' <summary>The stand-in has no custom object classes, so no object is ever a proxy.</summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Sub AssertWriteEnabled()
            If Not IsWriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite")
        End Sub

        Public Sub UpgradeOpen()
            If pDatabase Is Nothing Then Return
            Dim tr As Transaction = Transaction.ContextFor(Me)
            If tr Is Nothing Then Throw New InvalidOperationException("eNotOpenForRead: the object is not open in a transaction.")
            ' Opening the object for write a second time is accepted silently here. AutoCAD throws
            ' eWasOpenForWrite when UpgradeOpen is called on an object that is already open for
            ' write.
            tr.OpenForWrite(Me)
        End Sub

        ''' <summary>Opens an object owned by this one (e.g. an attribute) for write in the transaction this one is changed in.</summary>
        Friend Sub OpenSubObjectForWrite(subObject As DBObject)
            If subObject.pDatabase Is Nothing Then Return
            Dim tr As Transaction = Transaction.ContextFor(Me)
            If tr IsNot Nothing Then tr.OpenForWrite(subObject)
        End Sub

        Public Sub [Erase]()
            If pDatabase Is Nothing Then Throw New InvalidOperationException("eNoDatabase: the object is not in a database.")
            AssertWriteEnabled()
            If pErased Then Return
            pErased = True
            Dim owned As List(Of ObjectId) = OwnedIds()
            If owned IsNot Nothing Then
                For Each id As ObjectId In owned.ToList()
                    Dim subObject As DBObject = id.GetObjectDirect()
                    If subObject IsNot Nothing AndAlso Not subObject.pErased Then
                        OpenSubObjectForWrite(subObject)
                        subObject.pErased = True
                    End If
                Next
            End If
        End Sub

        ''' <summary>Ids of the objects this one owns (entities of a block, records of a table, attributes), or Nothing.</summary>
        Friend Overridable Function OwnedIds() As List(Of ObjectId)
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only the flag is set, and the object stays fully usable. AutoCAD's Dispose releases
            ' the native object behind the wrapper, and deletes it when it is not in a database.
            pDisposed = True
        End Sub

        Public Function Clone() As Object
            Dim copy As DBObject = DirectCast(MemberwiseClone(), DBObject)
            copy.pDatabase = Nothing
            copy.pHandle = 0
            copy.pOwnerId = ObjectId.Null
            copy.pErased = False
            copy.pRemoved = False
            copy.pDisposed = False
            copy.DeepenCopy(True)
            Return copy
        End Function

        ''' <summary>After MemberwiseClone: give the copy its own mutable state. forClone drops owned sub-objects.</summary>
        Protected Overridable Sub DeepenCopy(forClone As Boolean)
            If pXData IsNot Nothing Then pXData = New List(Of TypedValue)(pXData)
        End Sub

        Friend Function Snapshot() As DBObject
            Dim copy As DBObject = DirectCast(MemberwiseClone(), DBObject)
            copy.DeepenCopy(False)
            Return copy
        End Function

        ''' <summary>Puts back every field of an earlier Snapshot (rollback).</summary>
        Friend Sub RestoreFrom(snapshot As DBObject)
            Dim t As Type = Me.GetType()
            While t IsNot GetType(Object)
                For Each f As Reflection.FieldInfo In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    If f.Name = NameOf(pDisposed) Then Continue For
                    f.SetValue(Me, f.GetValue(snapshot))
                Next
                t = t.BaseType
            End While
        End Sub

        ''' <summary>Removes an owned object's id (rollback of an add).</summary>
        Friend Sub RemoveOwned(id As ObjectId)
            Dim owned As List(Of ObjectId) = OwnedIds()
            If owned IsNot Nothing Then owned.Remove(id)
        End Sub

        ''' <summary>XData of all applications, each group led by its 1001 app name; setting replaces the groups of the apps given.</summary>
        Public Property XData As ResultBuffer
            Get
                If pXData Is Nothing OrElse pXData.Count = 0 Then Return Nothing
                Return New ResultBuffer(pXData)
            End Get
            Set(value As ResultBuffer)
                AssertWriteEnabled()
                Dim groups As List(Of List(Of TypedValue)) = SplitXData(If(value Is Nothing, New TypedValue() {}, value.AsArray()))
                If pDatabase IsNot Nothing Then
                    For Each g As List(Of TypedValue) In groups
                        If Not pDatabase.RegAppTableDirect.HasName(CStr(g(0).Value)) Then Throw New InvalidOperationException("eRegappIdNotFound: " & CStr(g(0).Value))
                    Next
                End If
                Dim all As List(Of List(Of TypedValue)) = SplitXData(If(pXData Is Nothing, New TypedValue() {}, pXData.ToArray()))
                For Each g As List(Of TypedValue) In groups
                    Dim appName As String = CStr(g(0).Value)
                    Dim existingIndex As Integer = all.FindIndex(Function(a) String.Equals(CStr(a(0).Value), appName, StringComparison.OrdinalIgnoreCase))
                    If existingIndex >= 0 Then all.RemoveAt(existingIndex)
                    If g.Count > 1 Then
                        If existingIndex >= 0 Then all.Insert(existingIndex, g) Else all.Add(g)
                    End If
                Next
                ' No size limit is checked here. AutoCAD rejects XData beyond 16 KB per object.
                pXData = all.SelectMany(Function(g) g).ToList()
            End Set
        End Property

        Public Function GetXDataForApplication(applicationName As String) As ResultBuffer
            If pXData Is Nothing Then Return Nothing
            For Each g As List(Of TypedValue) In SplitXData(pXData.ToArray())
                If String.Equals(CStr(g(0).Value), applicationName, StringComparison.OrdinalIgnoreCase) Then Return New ResultBuffer(g)
            Next
            Return Nothing
        End Function

        Private Shared Function SplitXData(values As TypedValue()) As List(Of List(Of TypedValue))
            Dim groups As New List(Of List(Of TypedValue))
            For Each v As TypedValue In values
                If v.TypeCode = DxfCode.ExtendedDataRegAppName Then
                    If v.Value Is Nothing OrElse CStr(v.Value).Trim() = "" Then Throw New ArgumentException("eBadDxfSequence: empty application name.")
                    groups.Add(New List(Of TypedValue) From {v})
                ElseIf groups.Count = 0 Then
                    Throw New ArgumentException("eBadDxfSequence: XData must start with the application name (1001).")
                Else
                    groups(groups.Count - 1).Add(v)
                End If
            Next
            Return groups
        End Function
    End Class

    ''' <summary>
    ''' This class lacks the IEnumerable and IDisposable interfaces and the public constructor
    ''' taking TypedValue values that AutoCAD's ResultBuffer has. As a result, add-in code using
    ''' Using blocks, For Each or New ResultBuffer(values) on it does not compile against this
    ''' class.
    ''' </summary>
    Public Class ResultBuffer
        Private ReadOnly pValues As List(Of TypedValue)

        Public Sub New()
            pValues = New List(Of TypedValue)
        End Sub

        Friend Sub New(values As IEnumerable(Of TypedValue))
            pValues = New List(Of TypedValue)(values)
        End Sub

        Public Sub Add(value As TypedValue)
            pValues.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return pValues.ToArray()
        End Function
    End Class

    Public Structure TypedValue
        Private ReadOnly pTypeCode As Short
        Private ReadOnly pValue As Object

        Public Sub New(typeCode As DxfCode, value As Object)
            pTypeCode = CShort(typeCode)
            pValue = value
        End Sub

        ''' <summary>
        ''' This property is Friend here, while AutoCAD's TypedValue.TypeCode is public, so add-in
        ''' code cannot read the code of a value.
        ''' </summary>
        Friend ReadOnly Property TypeCode As Short
            Get
                Return pTypeCode
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return pValue
            End Get
        End Property
    End Structure

    Public Structure Extents3d
        Private ReadOnly pMin As Point3d
        Private ReadOnly pMax As Point3d

        Friend Sub New(minPoint As Point3d, maxPoint As Point3d)
            pMin = minPoint
            pMax = maxPoint
        End Sub

        Public ReadOnly Property MinPoint As Point3d
            Get
                Return pMin
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return pMax
            End Get
        End Property

        ''' <summary>
        ''' This method is Friend here and returns a new value. AutoCAD's Extents3d.AddPoint is
        ''' public and extends the instance in place.
        ''' </summary>
        Friend Function AddPoint(p As Point3d) As Extents3d
            Return New Extents3d(New Point3d(Math.Min(pMin.X, p.X), Math.Min(pMin.Y, p.Y), Math.Min(pMin.Z, p.Z)),
                                 New Point3d(Math.Max(pMax.X, p.X), Math.Max(pMax.Y, p.Y), Math.Max(pMax.Z, p.Z)))
        End Function

        ''' <summary>Extents of the points; throws for none (an entity without geometry has no extents).</summary>
        Friend Shared Function FromPoints(points As IEnumerable(Of Point3d)) As Extents3d
            Dim result As Extents3d? = Nothing
            For Each p As Point3d In points
                result = If(result.HasValue, result.Value.AddPoint(p), New Extents3d(p, p))
            Next
            If Not result.HasValue Then Throw New InvalidOperationException("eInvalidExtents")
            Return result.Value
        End Function
    End Structure

    Public Class XrefGraph
        Private ReadOnly pNodes As List(Of XrefGraphNode)

        Friend Sub New(nodes As List(Of XrefGraphNode))
            pNodes = nodes
        End Sub

        Public ReadOnly Property NumNodes As Integer
            Get
                Return pNodes.Count
            End Get
        End Property

        Public Function GetXrefNode(index As Integer) As XrefGraphNode
            Return pNodes(index)
        End Function
    End Class

    Public Class XrefGraphNode
        Private ReadOnly pName As String
        Private ReadOnly pDatabase As Database
        Private ReadOnly pIsNested As Boolean

        Friend Sub New(name As String, database As Database, isNested As Boolean)
            pName = name
            pDatabase = database
            pIsNested = isNested
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return pName
            End Get
        End Property

        ''' <summary>The xref's own database; Nothing when its file was not found.</summary>
        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property

        Public ReadOnly Property IsNested As Boolean
            Get
                Return pIsNested
            End Get
        End Property
    End Class

    Public Class Layout
        Inherits DBObject

        Private pLayoutName As String
        Private pBlockTableRecordId As ObjectId

        Friend Sub New(layoutName As String, blockTableRecordId As ObjectId)
            pLayoutName = layoutName
            pBlockTableRecordId = blockTableRecordId
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYOUT"
            End Get
        End Property

        ''' <summary>
        ''' This property is Friend here, while AutoCAD's Layout.LayoutName is public.
        ''' </summary>
        Friend ReadOnly Property LayoutName As String
            Get
                Return pLayoutName
            End Get
        End Property

        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                Return pBlockTableRecordId
            End Get
        End Property
    End Class

    ''' <summary>Layouts of the working database (the stand-in's drawings have the "Model" layout).</summary>
    Public NotInheritable Class LayoutManager
        Private ReadOnly pDatabase As Database

        Private Sub New(database As Database)
            pDatabase = database
        End Sub

        Public Shared ReadOnly Property Current As LayoutManager
            Get
                If Database.WorkingDatabase Is Nothing Then Throw New InvalidOperationException("No working database.")
                Return New LayoutManager(Database.WorkingDatabase)
            End Get
        End Property

        ''' <summary>
        ''' This property is read-only here. AutoCAD's LayoutManager.CurrentLayout can also be set
        ''' to switch to another layout.
        ''' </summary>
        Public ReadOnly Property CurrentLayout As String
            Get
                Return pDatabase.CurrentLayoutName
            End Get
        End Property

        Public Function GetLayoutId(name As String) As ObjectId
            For Each l As Layout In pDatabase.Layouts
                If String.Equals(l.LayoutName, name, StringComparison.OrdinalIgnoreCase) AndAlso Not l.pErased Then Return l.ObjectId
            Next
            Return ObjectId.Null
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>Runtime class of a database object (reached through ObjectId.ObjectClass); DxfName as in DXF ("LINE", "INSERT"...).</summary>
    Public NotInheritable Class RXClass
        Private ReadOnly pDxfName As String

        Friend Sub New(dxfName As String)
            pDxfName = dxfName
        End Sub

        Public ReadOnly Property DxfName As String
            Get
                Return pDxfName
            End Get
        End Property
    End Class

End Namespace
