' Part of the API server stand-in: reads the multipart/form-data bodies that ApiClient sends for
' model uploads and error reports.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Multipart
    Public Class Part
        Public Property Name As String
        Public Property FileName As String
        Public Property Data As Byte()
    End Class

    Public Shared Function Parse(contentType As String, raw As Byte()) As List(Of Part)
        Dim parts As New List(Of Part)
        Dim boundary = Regex.Match(contentType, "boundary=""?([^"";]+)""?").Groups(1).Value
        ' Latin-1 maps each byte to one character, so file bytes survive the round trip.
        Dim latin = Encoding.GetEncoding(28591)
        Dim text = latin.GetString(raw)
        For Each chunk In text.Split({"--" & boundary}, StringSplitOptions.None).Skip(1)
            Dim headerEnd = chunk.IndexOf(vbCrLf & vbCrLf)
            If headerEnd < 0 Then Continue For
            Dim headers = chunk.Substring(0, headerEnd)
            Dim data = chunk.Substring(headerEnd + 4)
            If data.EndsWith(vbCrLf) Then data = data.Substring(0, data.Length - 2)
            Dim fileName = Regex.Match(headers, "filename=""?([^"";\r\n]+)""?")
            parts.Add(New Part With {
                .Name = Regex.Match(headers, "[^e]name=""?([^"";\r\n]+)""?").Groups(1).Value,
                .FileName = If(fileName.Success, fileName.Groups(1).Value, Nothing),
                .Data = latin.GetBytes(data)})
        Next
        Return parts
    End Function
End Class
