' Reads the first worksheet of an Excel workbook and builds a map from image file name to product
' code. The first row of the used range is treated as the header row. Two columns are located by
' matching one of several accepted header names, then each later row supplies one file-name and
' product-code pair.
Imports ClosedXML.Excel
Imports System.IO

Namespace Services

Public Class ExcelMappingService

    Public Function LoadMappings(filePath As String) As Dictionary(Of String, String)
        ' Keys compare ignoring case, so "A.jpg" and "a.JPG" share one entry.
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Using workbook As New XLWorkbook(filePath)
            Dim sheet = workbook.Worksheet(1)
            Dim used = sheet.RangeUsed()
            ' An empty sheet returns an empty dictionary instead of throwing.
            If used Is Nothing Then Return result

            Dim firstRow = used.RangeAddress.FirstAddress.RowNumber
            Dim fileNameCol As Integer = -1
            Dim productCodeCol As Integer = -1

            ' If several headers match the same role, the rightmost column wins, because each
            ' later match overwrites the index.
            For col = used.RangeAddress.FirstAddress.ColumnNumber To used.RangeAddress.LastAddress.ColumnNumber
                Dim header = sheet.Cell(firstRow, col).GetString().Trim()

                If String.Equals(header, "원본파일", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(header, "파일명", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(header, "filename", StringComparison.OrdinalIgnoreCase) Then
                    fileNameCol = col
                End If

                If String.Equals(header, "상품코드", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(header, "productcode", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(header, "sku", StringComparison.OrdinalIgnoreCase) Then
                    productCodeCol = col
                End If
            Next

            If fileNameCol < 0 OrElse productCodeCol < 0 Then
                Throw New InvalidDataException("Excel에서 '원본파일'과 '상품코드' 열을 찾지 못했습니다.")
            End If

            For row = firstRow + 1 To used.RangeAddress.LastAddress.RowNumber
                Dim fileName = sheet.Cell(row, fileNameCol).GetString().Trim()
                Dim productCode = sheet.Cell(row, productCodeCol).GetString().Trim()
                ' Rows with either cell blank are skipped without error.
                If fileName.Length = 0 OrElse productCode.Length = 0 Then Continue For

                ' Only the bare name is kept, e.g. "C:\img\a.jpg" becomes "a.jpg", so lookups must
                ' use file names without folders.
                Dim key = Path.GetFileName(fileName)
                ' A file name repeated lower in the sheet overwrites the earlier product code
                ' instead of throwing.
                result(key) = productCode
            Next
        End Using

        Return result
    End Function

End Class

End Namespace
