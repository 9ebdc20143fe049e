Imports System.Reflection
Imports Autodesk.AutoCAD.Host

''' <summary>
''' Plays the host program (acad.exe) for the plug-in tests: its start once (one drawing, the
''' built-in commands), then a plug-in loaded from the test's output folder and lines typed at its
''' command line.
''' </summary>
Friend Module Host
    Private started As Boolean

    ''' <summary>
    ''' Loads the plug-in (its commands replace those of the same name), types the lines at
    ''' `Command: ` until they and what the commands queue run out, and returns the command line's text.
    ''' </summary>
    Function Type(plugInDll As String, ParamArray lines() As String) As String
        If Not started Then
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Add("Drawing1.dwg")
            CommandLine.AddBuiltInCommands()
            started = True
        End If
        Program.Load(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), plugInDll))
        Dim out As New StringWriter, savedIn = Console.In, savedOut = Console.Out
        Console.SetIn(New StringReader(String.Join(vbLf, lines) & vbLf))
        Console.SetOut(out)
        Try
            CommandLine.Run()
        Finally
            Console.SetIn(savedIn)
            Console.SetOut(savedOut)
            UI.Reset()
        End Try
        Return out.ToString()
    End Function

    ''' <summary>The value of a system variable of the drawing's host (FILEDIA, ...).</summary>
    Function Variable(name As String) As Object
        Return Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable(name)
    End Function

    ''' <summary>Asserts that the parts stand in the transcript in this order.</summary>
    Sub AssertInOrder(transcript As String, ParamArray parts() As String)
        Dim at = 0
        For Each part In parts
            Dim found = transcript.IndexOf(part, at, StringComparison.Ordinal)
            Assert.True(found >= 0, "Not found after position " & at & ": " & part & vbLf & transcript)
            at = found + part.Length
        Next
    End Sub
End Module
