Imports System.Globalization

Namespace Cyraren

    Public Module Rotinas

        ' Texto como literal SQL, com as plicas duplicadas.
        Public Function CVTextoSQL(ByVal sTexto As String) As String
            ' Nothing becomes an empty literal, '', because "" & Nothing is "". O'Neil becomes
            ' 'O''Neil'.
            Return "'" & ("" & sTexto).Replace("'", "''") & "'"
        End Function

        ' Codigo postal na forma do pais: PT fica NNNN-NNN.
        Public Function CvPostalCode(ByVal sCodigo As String, ByVal sPais As String) As String
            sCodigo = ("" & sCodigo).Trim
            ' An empty code gives "Desconhecido" for any country. Codes for other countries only
            ' get trimmed.
            If sCodigo.Length = 0 Then Return "Desconhecido"
            If ("" & sPais).Trim.ToUpper <> "PT" Then Return sCodigo

            Dim sDigitos As String = ""
            ' Digits are collected up to seven. A letter after the first digit stops the scan:
            ' "1000-100 X" gives 1000100, but "4700 Braga 12" stops at B and keeps only 4700.
            For Each c As Char In sCodigo
                If Char.IsDigit(c) Then
                    sDigitos &= c
                    If sDigitos.Length = 7 Then Exit For
                ElseIf Char.IsLetter(c) And sDigitos.Length > 0 Then
                    Exit For
                End If
            Next
            If sDigitos.Length = 7 Then Return sDigitos.Substring(0, 4) & "-" & sDigitos.Substring(4)
            ' Four to six digits keep the first four with "-000", so 4700 becomes 4700-000. Fewer
            ' than four digits return the trimmed text unchanged.
            If sDigitos.Length >= 4 Then Return sDigitos.Substring(0, 4) & "-000"
            Return sCodigo
        End Function

        ' No maximo n caracteres.
        Public Function SubSTR(ByVal sTexto As String, ByVal n As Integer) As String
            If sTexto Is Nothing Then Return ""
            If sTexto.Length > n Then Return sTexto.Substring(0, n)
            Return sTexto
        End Function

        ' Data a partir do texto 'yyyy-MM-dd'.
        Public Function CVTextoData(ByVal sData As String) As Date
            sData = ("" & sData).Trim
            ' A value with a time part is cut to its first ten characters, so only the day is
            ' parsed. Any other layout throws FormatException.
            If sData.Length > 10 Then sData = sData.Substring(0, 10)
            Return Date.ParseExact(sData, "yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

        ' Pasta de um ficheiro, com "\" ou "/".
        Public Function GetDirectoryFile(ByVal sFicheiro As String) As String
            sFicheiro = "" & sFicheiro
            ' The last "\" or "/" splits the path, so a\b\f.xml gives a\b; with neither separator
            ' the result is "".
            Dim i As Integer = sFicheiro.LastIndexOfAny(New Char() {"\"c, "/"c})
            If i < 0 Then Return ""
            Return sFicheiro.Substring(0, i)
        End Function

        ' Texto do primeiro elemento com esse nome (sem prefixo) num texto XML.
        Public Function GetValueXML(ByVal sTag As String, ByVal sXML As String) As String
            Try
                Dim oDoc As XDocument = XDocument.Parse(sXML)
                ' The match uses only the local name, so namespace prefixes are ignored; the first
                ' match in document order wins, and Value joins all of its nested text.
                Dim oElem As XElement = oDoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = sTag)
                If oElem Is Nothing Then Return ""
                Return oElem.Value
            Catch ex As Exception
                ' XML that cannot be parsed also returns "", the same as a missing element, so
                ' callers cannot tell the two apart.
                Return ""
            End Try
        End Function

        ' Codigo da resposta da AT (elemento "code"), ex. "200".
        Public Function GetResponseXML(ByVal sXML As String) As String
            Return GetValueXML("code", sXML).Trim
        End Function

    End Module

End Namespace
