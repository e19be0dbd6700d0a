' Stand-in for the CAD host (the host example): opens a drawing, loads the add-in, then runs the commands read
' from standard input. Usage: AcadHost.exe DRAWING [ADDIN.dll]

Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Namespace AcadHost

    Module Program

        Private ReadOnly pCommands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly pExtensions As New List(Of IExtensionApplication)

        <STAThread>
        Sub Main(args As String())
            If args.Length < 1 OrElse args.Length > 2 Then
                Console.Error.WriteLine("Usage: AcadHost.exe DRAWING [ADDIN.dll]")
                Environment.Exit(2)
            End If
            Dim addinPath As String = If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORTERIOEldeFen.dll"))

            Editor.Input = New PumpingLineReader(Console.In)
            Editor.EchoInput = Console.IsInputRedirected
            Try
                Core.Application.DocumentManager.Open(args(0))
            Catch ex As System.Exception
                Console.Error.WriteLine("Cannot open drawing " & args(0) & ": " & ex.Message)
                Environment.Exit(1)
            End Try

            LoadAddin(addinPath)
            RunCommandLine()
            Quit()
            Environment.Exit(0)
        End Sub

        ''' <summary>The message of an exception with the messages of its inner exceptions.</summary>
        Private Function FullMessage(ex As System.Exception) As String
            Dim text As String = ex.Message
            Dim inner As System.Exception = ex.InnerException
            While inner IsNot Nothing
                text &= " (" & inner.Message & ")"
                inner = inner.InnerException
            End While
            Return text
        End Function

        ''' <summary>Registers the add-in's commands, then creates and initializes its extension applications.</summary>
        Private Sub LoadAddin(addinPath As String)
            Dim addinName As String = IO.Path.GetFileNameWithoutExtension(addinPath)
            Dim types As Type()
            Try
                types = Assembly.LoadFrom(addinPath).GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                Editor.WriteText("Error loading " & addinName & ": " & FullMessage(If(ex.LoaderExceptions.FirstOrDefault(), ex)) & vbNewLine)
            Catch ex As System.Exception
                Editor.WriteText("Error loading " & addinName & ": " & FullMessage(ex) & vbNewLine)
                Return
            End Try

            ' Every type is searched here. AutoCAD, when the assembly marks a class with the
            ' CommandClass attribute, looks for commands only in that class.
            For Each type As Type In types
                ' Only public static methods are registered here. AutoCAD also runs instance
                ' command methods, creating an instance of the declaring class for each document.
                For Each method As MethodInfo In type.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                    Dim attribute As CommandMethodAttribute = method.GetCustomAttribute(Of CommandMethodAttribute)()
                    If attribute IsNot Nothing Then pCommands(attribute.GlobalName) = method
                Next
            Next

            For Each type As Type In types
                ' Every class that implements IExtensionApplication is created here. AutoCAD, when
                ' the assembly names one class with the ExtensionApplication attribute, creates
                ' only that one.
                If type.IsClass AndAlso Not type.IsAbstract AndAlso GetType(IExtensionApplication).IsAssignableFrom(type) Then
                    Try
                        Dim extension As IExtensionApplication = CType(Activator.CreateInstance(type), IExtensionApplication)
                        pExtensions.Add(extension)
                        extension.Initialize()
                    Catch ex As System.Exception
                        Editor.WriteText("Error loading " & addinName & ": " & FullMessage(ex) & vbNewLine)
                    End Try
                End If
            Next
        End Sub

        ''' <summary>Reads lines until QUIT or the end of the input: a command name, or SAVE [PATH].</summary>
        Private Sub RunCommandLine()
            Do
                Dim line As String = Editor.ReadAnswer("Command: ")
                If line Is Nothing Then Return
                line = line.Trim
                If line.Length = 0 Then Continue Do
                Dim parts As String() = line.Split(New Char() {" "c}, 2)
                Dim name As String = parts(0)
                If name.Equals("QUIT", StringComparison.OrdinalIgnoreCase) Then Return
                If name.Equals("SAVE", StringComparison.OrdinalIgnoreCase) Then
                    Save(If(parts.Length > 1, parts(1).Trim, ""))
                Else
                    RunCommand(line)
                End If
            Loop
        End Sub

        Private Sub RunCommand(name As String)
            Dim method As MethodInfo = Nothing
            If Not pCommands.TryGetValue(name, method) Then
                Editor.WriteText("Unknown command """ & name & """." & vbNewLine)
                Return
            End If
            Try
                method.Invoke(Nothing, Nothing)
            Catch ex As TargetInvocationException
                Editor.StartLine()
                Editor.WriteText("Unhandled exception in " & name & ": " & FullMessage(ex.InnerException) & vbNewLine)
            End Try
            If System.Windows.Forms.Application.OpenForms.Count > 0 Then System.Windows.Forms.Application.DoEvents()
        End Sub

        ''' <summary>Saves the active drawing to path (default: its own file); Database.Save raises SaveComplete.</summary>
        Private Sub Save(path As String)
            Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
            Dim target As String = If(path.Length = 0, doc.Name, IO.Path.GetFullPath(path))
            If doc.IsReadOnly AndAlso String.Equals(target, doc.Name, StringComparison.OrdinalIgnoreCase) Then
                Editor.WriteText("The drawing is read-only." & vbNewLine)
                Return
            End If
            Try
                doc.Database.Save(target)
                Editor.StartLine()
                Editor.WriteText("Saved " & target & vbNewLine)
            Catch ex As System.Exception
                Editor.StartLine()
                Editor.WriteText("Error saving " & target & ": " & FullMessage(ex) & vbNewLine)
            End Try
        End Sub

        ''' <summary>Raises BeginQuit, then terminates each extension application.</summary>
        Private Sub Quit()
            Core.Application.RaiseBeginQuit()
            For Each extension As IExtensionApplication In pExtensions
                Try
                    extension.Terminate()
                Catch ex As System.Exception
                    Editor.StartLine()
                    Editor.WriteText("Error unloading: " & FullMessage(ex) & vbNewLine)
                End Try
            Next
            Editor.StartLine()
        End Sub

    End Module

    ''' <summary>Lines of a reader read on a background thread; while waiting it keeps open windows responsive.</summary>
    Friend NotInheritable Class PumpingLineReader
        Inherits IO.TextReader

        Private ReadOnly pLines As New BlockingCollection(Of String)
        Private pPending As String = Nothing
        Private pPendingPos As Integer

        Friend Sub New(source As IO.TextReader)
            Dim readerThread As New Thread(
                Sub()
                    Dim line As String = source.ReadLine()
                    While line IsNot Nothing
                        pLines.Add(line)
                        line = source.ReadLine()
                    End While
                    pLines.CompleteAdding()
                End Sub) With {.IsBackground = True}
            readerThread.Start()
        End Sub

        Public Overrides Function ReadLine() As String
            If pPending IsNot Nothing Then
                Dim rest As String = pPending.Substring(pPendingPos).TrimEnd(ChrW(10))
                pPending = Nothing
                Return rest
            End If
            Do
                Dim line As String = Nothing
                If pLines.TryTake(line, 20) Then Return line
                If pLines.IsCompleted Then Return Nothing
                If System.Windows.Forms.Application.OpenForms.Count > 0 Then System.Windows.Forms.Application.DoEvents()
            Loop
        End Function

        Public Overrides Function Read() As Integer
            If pPending Is Nothing Then
                Dim line As String = ReadLine()
                If line Is Nothing Then Return -1
                pPending = line & ChrW(10)
                pPendingPos = 0
            End If
            Dim c As Char = pPending(pPendingPos)
            pPendingPos += 1
            If pPendingPos >= pPending.Length Then pPending = Nothing
            Return AscW(c)
        End Function
    End Class

End Namespace
