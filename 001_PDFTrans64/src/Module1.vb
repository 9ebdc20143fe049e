''' <summary>
''' Values the forms share: the PDF picked last, and whether a TIFF was made to attach.
''' </summary>
Module Module1

    Public PDFInputFile As String
    Public blnTIFSaved As Boolean = False

End Module
