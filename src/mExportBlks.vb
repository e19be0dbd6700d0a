' Exports matching block references from an AutoCAD document to a SQLite database kept in the
' drawing's folder. ExportBlks opens or creates the database, selects blocks by the name filter in
' the settings, and deletes the rows stored earlier for this drawing name. It then inserts one row
' per block with its handle, block name, first matching attribute value and insertion X/Y. On both
' success and failure it releases the AutoCAD transaction, the document lock and the connection;
' errors go to TORTERIOMessaging.
Imports System.Data.SQLite
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports AppToolsInternal
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.Runtime


Module mExportBlks

    ''' <summary>
    ''' Joined with the drawing's folder, so all drawings in one folder write to the same database
    ''' file.
    ''' </summary>
    Public Const MelderDBFileName As String = "MelderDB.sqlite"
    Public Sub ExportBlks(ByVal doc As Document, ByVal FilePath As String)
        Dim Trans As Transaction = Nothing
        Dim docLock As DocumentLock = Nothing
        Dim dbCon As SQLiteConnection = Nothing
        Try

            Dim MelderDBPath As String = combinePathFile(System.IO.Path.GetDirectoryName(FilePath), MelderDBFileName)
            ' Rows are keyed by the bare file name; since each folder has its own database, that
            ' name tells the drawings in one database apart.
            Dim FileName As String = System.IO.Path.GetFileName(FilePath)

            ' T_Melder is created only together with a new file; an existing file is opened as is.
            If IO.File.Exists(MelderDBPath) = False Then
                SQLiteConnection.CreateFile(MelderDBPath)
                dbCon = New SQLiteConnection($"Data Source={MelderDBPath}" & "")
                dbCon.Open()
                Dim sQLiteCommand_CreateTable As SQLiteCommand = New SQLiteCommand(dbCon)
                Dim createTableSQLCMD As String = "create Table if not exists T_Melder (Handle text NOT NULL, DWGName text NOT NULL, Blockname text NOT NULL, Meldernummer text, PosX double, PosY double)"
                sQLiteCommand_CreateTable.CommandText = createTableSQLCMD
                sQLiteCommand_CreateTable.ExecuteNonQuery()
            Else
                dbCon = New SQLiteConnection($"Data Source={MelderDBPath}" & "")
                dbCon.Open()
            End If
            ' Blocks and attributes are opened only ForRead, and this transaction is disposed
            ' without a Commit.
            Trans = doc.Database.TransactionManager.StartTransaction
            docLock = doc.LockDocument()
            Dim bSelSet As SelectionSet = getSelectionSet_ByBlockNames(doc.Editor,
                                                                       My.Settings.AppConfig_MLDExport_BlkNameFilter,
                                                                       "*",
                                                                       True,
                                                                       False,
                                                                       "")
            ' Delete and inserts share one SQLite transaction; leaving the Using without Commit
            ' rolls it back, so old rows survive a failure. The old rows of this drawing go also
            ' when it has no matching block left.
            Using tr As SQLiteTransaction = dbCon.BeginTransaction
                ' Each entry is a Like pattern matched in upper case. For example, the setting
                ' "MNR;MELD*" gives two patterns, and the tag "Meldernummer" becomes
                ' "MELDERNUMMER", which matches "MELD*".
                Dim AttributeNames() As String = My.Settings.AppConfig_MLDExport_Attributenames.Split(";".ToCharArray)
                Dim delSql As SQLiteCommand = New SQLiteCommand(dbCon)
                delSql.CommandText = "DELETE FROM T_MELDER where DWGName = @DWGName"
                delSql.Parameters.AddWithValue("@DWGName", FileName)
                delSql.ExecuteNonQuery()
                If bSelSet IsNot Nothing AndAlso bSelSet.Count > 0 Then
                    Dim colDBObj As DBObjectCollection = SelectionSet_to_DBObjectCollection(bSelSet, Trans, OpenMode.ForRead)
                    For Each blk As BlockReference In colDBObj
                        Dim Meldernummer As String = ""
                        ' The first tag matching any pattern supplies the value. The scan stops
                        ' only once that value is non-empty; if nothing matches, Meldernummer
                        ' stays "" and the row is still inserted.
                        For Each itm As ObjectId In blk.AttributeCollection
                            Dim ATr As AttributeReference = Trans.GetObject(itm, OpenMode.ForRead)
                            For Each attrName In AttributeNames
                                If ATr.Tag.ToUpper Like attrName.ToUpper Then
                                    Meldernummer = ATr.TextString
                                    Exit For
                                End If
                            Next
                            If Meldernummer <> String.Empty Then
                                Exit For
                            End If
                        Next

                        ' The coordinates go into the SQL text instead of parameters. A comma
                        ' decimal separator from the current culture is replaced with a dot, so
                        ' "12,5" becomes 12.5.
                        Dim pntIns As Point3d = blk.Position
                        Dim sql As String = "INSERT INTO T_MELDER (Handle, DWGName, Blockname, Meldernummer,posX,posY) VALUES (@Handle, @DWGName, @Blockname, @Meldernummer, " _
                                                                       & pntIns.X.ToString.Replace(",", ".") & ", " _
                                                                       & pntIns.Y.ToString.Replace(",", ".") & ")"

                        ' The delete command object is reused for each insert, so its old
                        ' parameters are cleared before the four new values are bound.
                        delSql.CommandText = sql
                        delSql.Parameters.Clear()
                        delSql.Parameters.AddWithValue("@Handle", blk.Handle.ToString)
                        delSql.Parameters.AddWithValue("@DWGName", FileName)
                        delSql.Parameters.AddWithValue("@Blockname", blk.Name)
                        delSql.Parameters.AddWithValue("@Meldernummer", Meldernummer)
                        delSql.ExecuteNonQuery()
                    Next
                End If
                tr.Commit()
            End Using
            Trans.Dispose()
            docLock.Dispose()
            dbCon.Close()
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler beim Exportieren von Blöcken/Meldern", "", ex)
            If Trans IsNot Nothing Then
                Trans.Dispose()
            End If
            If docLock IsNot Nothing Then
                docLock.Dispose()
            End If
            If dbCon IsNot Nothing Then
                dbCon.Close()
            End If
        End Try
    End Sub

End Module
