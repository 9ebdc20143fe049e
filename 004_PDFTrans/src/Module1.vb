''' <summary>
''' Starts the program: stores the first command-line argument as the input PDF path, flags
''' command-line mode in shared fields, then shows frmOpenPDF.
''' </summary>
Module Module1

    Public PDFInputFile As String
    Public TIFOutFile As String
    Public PDFOutFile As String
    Public blnCommandLine As Boolean = False
    <STAThread()> _
    Sub main(ByVal sArgs() As String)

        If sArgs.Length = 0 Then
            Console.WriteLine("PDFTrans! <-no arguments passed->")
        Else
            For intIdx As Integer = 0 To sArgs.Length - 1
                ' Only the first argument is stored, however many are passed.
                PDFInputFile = sArgs(0)
                blnCommandLine = True
            Next
        End If
        ' Runs a message loop until the form closes, so the shared fields are already set when it
        ' opens.
        Application.Run(frmOpenPDF)
    End Sub

End Module
