''' <summary>
''' Values the forms share: the PDF picked last, the TIFF and PDF of a conversion, and whether a
''' TIFF was made (frmOpenPDF) or a PDF name chosen (frmSaveTIF).
''' </summary>
Module Module1

    Public PDFInputFile As String
    Public TIFOutFile As String
    Public PDFOutFile As String
    Public blnTIFSaved As Boolean = False

End Module
