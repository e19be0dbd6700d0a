' Stand-in for the maker's message log (TORTERIOMessaging): collects messages with rising ids and writes them to the command line.

Imports TORTERIO.TORTERIOAcadConn

Namespace TORTERIO.TORTERIOTools

    Public Module TORTERIOMessaging

        ''' <summary>A message's type; All also serves as the filter for every type.</summary>
        Public Enum MsgTypes
            Undefined
            Information
            All
        End Enum

        ''' <summary>One collected message.</summary>
        Friend NotInheritable Class MessageEntry
            Friend ReadOnly Id As Long
            Friend ReadOnly Text As String
            Friend ReadOnly Source As String
            Friend ReadOnly Exception As System.Exception
            Friend ReadOnly Type As MsgTypes

            Friend Sub New(id As Long, text As String, source As String, exception As System.Exception, type As MsgTypes)
                Me.Id = id
                Me.Text = text
                Me.Source = source
                Me.Exception = exception
                Me.Type = type
            End Sub
        End Class

        Private ReadOnly pMessages As New List(Of MessageEntry)
        Private ReadOnly pLock As New Object

        ''' <summary>The messages collected so far, oldest first (ids 1, 2, ...).</summary>
        Friend ReadOnly Property Messages As IReadOnlyList(Of MessageEntry)
            Get
                SyncLock pLock
                    Return pMessages.ToList().AsReadOnly()
                End SyncLock
            End Get
        End Property

        Private Function Matches(entry As MessageEntry, msgType As MsgTypes) As Boolean
            Return msgType = MsgTypes.All OrElse entry.Type = msgType
        End Function

        Public Sub MessageAdd(msg As String, source As String)
            MessageAdd(msg, source, Nothing, MsgTypes.Undefined, False, Nothing)
        End Sub

        Public Sub MessageAdd(msg As String, source As String, ex As System.Exception)
            MessageAdd(msg, source, ex, MsgTypes.Undefined, False, Nothing)
        End Sub

        ''' <summary>Adds a message; showNow writes it to the command line at once (owner: a dialog's parent, the command line has none).</summary>
        Public Sub MessageAdd(msg As String, source As String, ex As System.Exception, msgType As MsgTypes, showNow As Boolean, owner As Object)
            Dim id As Long
            SyncLock pLock
                id = pMessages.Count + 1
                pMessages.Add(New MessageEntry(id, msg, source, ex, msgType))
            End SyncLock
            If showNow Then MessagesShow(id - 1, MsgTypes.All, owner, False, False)
        End Sub

        ''' <summary>The id of the last message of that type, 0 when there is none.</summary>
        Public Function MessagesLastID(Optional msgType As MsgTypes = MsgTypes.All) As Long
            SyncLock pLock
                Dim last As MessageEntry = pMessages.LastOrDefault(Function(m) Matches(m, msgType))
                Return If(last Is Nothing, 0, last.Id)
            End SyncLock
        End Function

        ''' <summary>True when a message after that id is not an information.</summary>
        Public Function MessagesErrOccured(afterId As Long) As Boolean
            SyncLock pLock
                Return pMessages.Any(Function(m) m.Id > afterId AndAlso m.Type <> MsgTypes.Information)
            End SyncLock
        End Function

        ''' <summary>Writes the messages after that id (of that type) to the command line, each with its exception's message;
        ''' withSource adds the source, withDetails the exception's full text (owner: a dialog's parent, the command line has none).</summary>
        Public Sub MessagesShow(afterId As Long, Optional msgType As MsgTypes = MsgTypes.All, Optional owner As Object = Nothing, Optional withSource As Boolean = False, Optional withDetails As Boolean = False)
            Dim shown As List(Of MessageEntry)
            SyncLock pLock
                shown = pMessages.Where(Function(m) m.Id > afterId AndAlso Matches(m, msgType)).ToList()
            End SyncLock
            For Each entry As MessageEntry In shown
                Dim line As String = entry.Text
                If entry.Exception IsNot Nothing Then
                    line &= ": " & If(withDetails, entry.Exception.ToString(), entry.Exception.Message)
                End If
                If withSource Then line &= " [" & entry.Source & "]"
                AcSendMessage(line, True, False)
            Next
            If shown.Count > 0 Then AcSendMessage("", False, True)
        End Sub

    End Module

End Namespace
