' Checks the numbering of detector numbers of the form "group/address" in T_Melder and returns
' only the rows that break a rule, each with a reason in Kommentar. The sorted rows are walked in
' order while the last group, address and row index are tracked. Within a group each address must
' be the previous one plus 1, ignoring an "E". A new group must start at 1, and the last member of
' the previous group must end with "E". Flagged rows are copied into an empty clone of the query
' result, so one row can appear more than once.
Imports System.Data.SQLite

Public Class cAusw_AdrStruktur
    Inherits cTORTERIOAuswertung
    Public Overrides ReadOnly Property Bezeichnung As String
        Get
            Return "Adress Struktur"
        End Get
    End Property
    Public Overrides Function GetList(db As SQLite.SQLiteConnection) As DataTable
        Dim myTable As DataTable = Nothing
        Try
            Dim Cmd As SQLiteCommand
            Cmd = New SQLiteCommand(db)
            ' Sorted by the group text, then by the address as a number, so "2/10" follows "2/9".
            Dim SqlStr As String = "select *,'' as Kommentar  " & vbCr & _
                "from T_Melder " & vbCr & _
                "Order by substr(Meldernummer, 1, instr(Meldernummer, '/')), cast(substr(Meldernummer, instr(Meldernummer, '/') + 1) as integer), Meldernummer ASC"

            Cmd.CommandText = SqlStr
            Dim da As New SQLiteDataAdapter(Cmd)

            Dim ds As New DataSet
            da.Fill(ds)
            If ds.Tables.Count > 0 Then
                Dim tmpTable As DataTable
                tmpTable = ds.Tables(0)
                Dim LastMaster As String = ""
                Dim LastAdr As String = ""
                ' Index of the last row with "/", the previous member that a finding names.
                Dim LastRow As Integer = -1
                Dim returnTable As DataTable
                returnTable = tmpTable.Clone
                ' Rows without "/" are skipped and do not change the tracked state.
                For i = 0 To tmpTable.Rows.Count - 1
                    If tmpTable.Rows(i)("Meldernummer").ToString.Contains("/") Then
                        ' If one row throws, it is left unflagged and the tracked state keeps its
                        ' earlier values.
                        Try
                            Dim newMaster As String = tmpTable.Rows(i)("Meldernummer").ToString.Split("/")(0)
                            Dim newAdr As String = tmpTable.Rows(i)("Meldernummer").ToString.Split("/")(1)
                            If newMaster = LastMaster Then
                                ' For example, "2/5" after "2/3" flags both rows, each naming the
                                ' other's number; "2/4" after "2/3" passes.
                                If Val(LastAdr) + 1 = Val(newAdr.Replace("E", "")) Then
                                    'ok

                                Else
                                    'bei wiederholende Positionen gibt es darauf eine Warnung
                                    'muss nicht fortlaufend sein
                                    tmpTable.Rows(LastRow)("Kommentar") = "Nicht fortlaufende Nummerierung(" & tmpTable.Rows(i)("Meldernummer").ToString & ")"
                                    tmpTable.Rows(i)("Kommentar") = "Nicht fortlaufende Nummerierung(" & tmpTable.Rows(LastRow)("Meldernummer").ToString & ")"
                                    returnTable.ImportRow(tmpTable.Rows(LastRow))
                                    returnTable.ImportRow(tmpTable.Rows(i))
                                End If
                            Else
                                'neue Gruppe
                                If LastRow >= 0 Then
                                    ' The group changed, so the previous group member must have
                                    ' closed its group with "E".
                                    If tmpTable.Rows(LastRow)("Meldernummer").ToString.EndsWith("E") = False Then
                                        ' The closing check runs only when a group changes, so the
                                        ' last group in the table is never checked for "E".
                                        tmpTable.Rows(LastRow)("Kommentar") = "E fehlt"
                                        returnTable.ImportRow(tmpTable.Rows(LastRow))
                                    End If
                                End If
                                ' For example, "3/2" as the first row of group 3 is flagged.
                                If Not Val(newAdr.Replace("E", "")) = 1 Then
                                    tmpTable.Rows(i)("Kommentar") = "Gruppe beginnt nicht mit 1"
                                    returnTable.ImportRow(tmpTable.Rows(i))
                                End If

                            End If

                            ' Updated even after a row is flagged, so the next row is compared
                            ' with this one.
                            LastMaster = newMaster
                            LastAdr = newAdr
                            LastRow = i
                        Catch ex As Exception

                        End Try
                    End If

                Next
                myTable = returnTable
            End If


        Catch ex As Exception

        End Try
        ' Nothing if the query fails; an empty table if every row passes.
        Return myTable
    End Function

End Class
