' Shared helpers for a form-based app: key filtering, reading settings from text files in the
' startup folder, and parsing the HTML of a RUC lookup page into Person and condition history
' records. SetPerson and SetHistoryCondition both split the page on angle brackets and line
' breaks. They keep the trimmed, non-empty pieces that EsNoAdmitido does not reject, then read
' fields by fixed positions in that list. Both rely on sisVariable for the rejected tag list and
' the state texts. The rest covers process shutdown and an ASCII letter test.
Imports System.IO
Imports System.Data.SqlClient

Public Class sisFuncion

    ''' <summary>
    ''' For a KeyDown handler: only numeric keypad digits and Backspace get through, and every other
    ''' key, including the top-row digits, gets SuppressKeyPress.
    ''' </summary>
    Public Shared Sub NumberOnly(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If Not ((e.KeyValue >= Keys.NumPad0 And e.KeyValue <= Keys.NumPad9) Or e.KeyValue = Keys.Back) Then
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the whole text of the file exactly as stored, so a trailing line break stays in the
    ''' result; a missing file throws from the StreamReader constructor.
    ''' </summary>
    Public Shared Function setTipoRegistro() As String
        Dim ArchRuta As String = Application.StartupPath + "\" + "systipreg.dll"
        Dim leer_archivo As System.IO.TextReader
        Dim contenido_archivo As String = ""
        leer_archivo = New System.IO.StreamReader(ArchRuta)
        contenido_archivo = leer_archivo.ReadToEnd
        leer_archivo.Close()
        Return contenido_archivo
    End Function

    Public Shared Function SetCia() As String
        Dim ArchRuta As String = Application.StartupPath + "\" + "sysCia.dll"
        Dim leer_archivo As System.IO.TextReader
        Dim contenido_archivo As String
        leer_archivo = New StreamReader(ArchRuta)
        contenido_archivo = leer_archivo.ReadToEnd
        leer_archivo.Close()
        Return contenido_archivo
    End Function

    Public Shared Function SetRUC() As String
        Dim ArchRuta As String = Application.StartupPath + "\" + "sysRUC.dll"
        Dim leer_archivo As System.IO.TextReader
        Dim contenido_archivo As String
        leer_archivo = New StreamReader(ArchRuta)
        contenido_archivo = leer_archivo.ReadToEnd
        leer_archivo.Close()
        Return contenido_archivo
    End Function

    Public Shared Function SetServer() As String
        Dim ArchRuta As String = Application.StartupPath + "\" + "SERVER.txt"
        Dim leer_archivo As System.IO.TextReader
        Dim contenido_archivo As String
        leer_archivo = New StreamReader(ArchRuta)
        contenido_archivo = leer_archivo.ReadToEnd
        leer_archivo.Close()
        Return contenido_archivo
    End Function

    Public Shared Function SetBD() As String
        Dim ArchRuta As String = Application.StartupPath + "\" + "BD.txt"
        Dim leer_archivo As System.IO.TextReader
        Dim contenido_archivo As String
        leer_archivo = New StreamReader(ArchRuta)
        contenido_archivo = leer_archivo.ReadToEnd
        leer_archivo.Close()
        Return contenido_archivo
    End Function

    ''' <summary>
    ''' Reads SERVER1.txt, in the same way as the readers above.
    ''' </summary>
    Public Shared Function SetPWD() As String
        Dim ArchRuta As String = Application.StartupPath + "\" + "SERVER1.txt"
        Dim leer_archivo As System.IO.TextReader
        Dim contenido_archivo As String
        leer_archivo = New StreamReader(ArchRuta)
        contenido_archivo = leer_archivo.ReadToEnd
        leer_archivo.Close()
        Return contenido_archivo
    End Function

    ''' <summary>
    ''' Returns Nothing when one piece or none survives the filter; otherwise it reads fields by
    ''' index, so a shifted page layout gives wrong fields or an ArgumentOutOfRangeException.
    ''' </summary>
    Shared Function SetPerson(ByVal OutHmtl As String) As Person

        Dim xdato As New Person

        ' Splitting on both brackets separates tag bodies from text: "<td>ACTIVO</td>" gives "",
        ' "td", "ACTIVO", "/td", "", and only "ACTIVO" survives the filter below.
        Dim ArrCadena() As String = OutHmtl.Split("<", ">", vbLf, vbCr)
        Dim lstDato As New List(Of String)

        For i = 0 To ArrCadena.Length - 1
            If Not String.IsNullOrEmpty(ArrCadena(i).Trim) Then
                ' The piece is tested upper-cased but stored in its original case.
                If Not EsNoAdmitido(ArrCadena(i).ToUpper.Trim) Then
                    lstDato.Add(ArrCadena(i).Trim)
                End If
            End If
        Next

        ' One piece or none left means the page holds no record, and Nothing is returned.
        If lstDato.Count <= 1 Then Return Nothing

        With xdato
            ' Piece 1 is read as 11 RUC characters followed by the name after the first hyphen; a
            ' piece shorter than 11 characters throws.
            .Ruc = lstDato.Item(1).Substring(0, 11).ToUpper.Trim

            ' For RUCs starting with "10" the state sits at piece 13 instead of 11, and no
            ' commercial name is read.
            If .Ruc.StartsWith("10") Then

                ' InStr returns 0 when there is no hyphen, so Mid starts at 1 and the whole piece
                ' becomes the name; single quotes are stripped.
                .Name = Replace(Mid(lstDato.Item(1), InStr(lstDato.Item(1), "-") + 1), "'", "").Trim
                .ComertialName = ""
                .State = lstDato.Item(13).Trim
                ' With state ACTIVO or SUSPENCION TEMPORAL, condition, address and phone come from
                ' pieces 15, 17 and 19; any other state moves each one two pieces on, to 17, 19
                ' and 21.
                .Condition = If(.State = sisVariable.Activo Or .State = sisVariable.SuspencionTemporal, lstDato.Item(15), lstDato.Item(17))
                .Direction = Replace(If(.State = sisVariable.Activo Or .State = sisVariable.SuspencionTemporal, lstDato.Item(17), lstDato.Item(19)), "'", "")
                .Fono = Replace(If(.State = sisVariable.Activo Or .State = sisVariable.SuspencionTemporal, lstDato.Item(19), lstDato.Item(21)), "'", "")
            Else
                .Name = Replace(Mid(lstDato.Item(1), InStr(lstDato.Item(1), "-") + 1), "'", "").Trim
                ' Commercial name at 5 and state at 11, then 13/15/17 for active or suspended
                ' states and 15/17/19 for any other.
                .ComertialName = lstDato.Item(5)
                .State = lstDato.Item(11)
                .Condition = If(.State = sisVariable.Activo Or .State = sisVariable.SuspencionTemporal, lstDato.Item(13), lstDato.Item(15))
                .Direction = Replace(If(.State = sisVariable.Activo Or .State = sisVariable.SuspencionTemporal, lstDato.Item(15), lstDato.Item(17)), "'", "")
                .Fono = Replace(If(.State = sisVariable.Activo Or .State = sisVariable.SuspencionTemporal, lstDato.Item(17), lstDato.Item(19)), "'", "")
            End If
        End With
        Return xdato

    End Function


    ''' <summary>
    ''' Joins the pieces after the "Fecha Hasta" header, up to the fiscal address label, into a
    ''' comma list, then groups them in threes as description, start date and end date.
    ''' </summary>
    Shared Function SetHistoryCondition(ByVal objDato As Person, ByVal OutHmtl As String) As List(Of PerHistorycondition)
        Dim pos As Integer
        Dim LstCond As New List(Of PerHistorycondition)
        Dim xdato As New PerHistorycondition
        Dim CadHis As String = ""
        Dim ArrCadena() As String = OutHmtl.Split("<", ">", vbLf, vbCr)
        Dim lstDato As New List(Of String)

        For i = 0 To ArrCadena.Length - 1
            If Not String.IsNullOrEmpty(ArrCadena(i).Trim) Then
                If Not EsNoAdmitido(ArrCadena(i).ToUpper.Trim) Then
                    lstDato.Add(ArrCadena(i).Trim)
                End If
            End If
        Next

        If lstDato.Count <= 1 Then Return Nothing

        ' IndexOf needs an exact match; without the header it returns -1 and the scan starts at
        ' piece 0.
        pos = lstDato.IndexOf("Fecha Hasta")
        Dim ArrCadHis() As String
        For i = pos + 1 To lstDato.Count - 1
            ' A piece is kept if it starts with an ASCII letter, parses as a date under the
            ' current culture, or is a lone hyphen.
            If EsLetra(lstDato.Item(i).Substring(0, 1)) Or IsDate(lstDato.Item(i)) Or lstDato.Item(i) = "-" Then
                CadHis &= lstDato.Item(i).Trim & ","
            End If
            ' The stop test runs after the keep test, so the label itself, which starts with a
            ' letter, is appended too.
            If lstDato.Item(i).Contains("Dirección del Domicilio Fiscal") Then
                Exit For
            End If
        Next

        ' Drops the trailing comma; if nothing was collected, CadHis is empty and Substring with
        ' length -1 throws.
        CadHis = CadHis.Substring(0, CadHis.Length - 1)
        ArrCadHis = CadHis.Split(",")
        ' Three or fewer pieces give Nothing, not an empty list; one row plus the appended label
        ' gives 4 pieces and passes.
        If ArrCadHis.Length <= 3 Then Return Nothing

        For i = 0 To ArrCadHis.Length - 1
            ' A new record starts at every third piece, whatever was filled, so the grouping
            ' depends on pieces arriving as description, start, end.
            If (i Mod 3 = 0) Then
                xdato = New PerHistorycondition
            End If
            ' A new record's properties are Nothing, which VB's = treats as equal to String.Empty,
            ' so these tests see them as empty.
            If xdato.Description = String.Empty And EsLetra(ArrCadHis(i).Substring(0, 1)) Then
                xdato.Description = ArrCadHis(i).Trim
            ElseIf xdato.Description <> String.Empty And xdato.DateIni = String.Empty And (IsDate(ArrCadHis(i)) Or ArrCadHis(i).Equals("-")) Then
                xdato.DateIni = ArrCadHis(i)
            ElseIf xdato.Description <> String.Empty And xdato.DateIni <> String.Empty And xdato.DateFin = String.Empty And IsDate(ArrCadHis(i)) Then
                xdato.DateFin = ArrCadHis(i)
                LstCond.Add(xdato)
            End If
        Next
        Return LstCond

    End Function

    ''' <summary>
    ''' True when the upper-cased piece starts with any entry of StrNoAdmitidos. An entry that
    ''' starts with a letter is a tag name and matches only where no letter follows it, so data
    ''' text such as "TRANSPORTES" is kept.
    ''' </summary>
    Private Shared Function EsNoAdmitido(Cadena As String) As Boolean
        Dim res As Boolean = False
        ' Each entry is trimmed, so " VALUE" matches text beginning with VALUE.
        Dim lstError() As String = sisVariable.StrNoAdmitidos.Split(",")
        For i = 0 To lstError.Length - 1
            Dim entrada As String = lstError(i).Trim
            ' Entry "TD" rejects "TD" and "TD CLASS" but keeps "TDX"; "TH" keeps "THE". Entries
            ' not starting with a letter match any prefix, so "/B" also rejects "/BODY".
            If Cadena.StartsWith(entrada) AndAlso Not (Char.IsLetter(entrada(0)) AndAlso Cadena.Length > entrada.Length AndAlso Char.IsLetter(Cadena(entrada.Length))) Then
                res = True
                Exit For
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' End stops the whole application at once rather than closing just the given form.
    ''' </summary>
    Public Shared Sub Unload(ByVal objForm As System.Windows.Forms.Form)
        End
    End Sub

    ''' <summary>
    ''' Asks each process with this name to close its main window and waits up to 10 seconds for
    ''' it to end, so a process that ignores the request is left running.
    ''' </summary>
    Public Shared Sub CerrarProcesos(ByVal procName As String)
        Dim p As System.Diagnostics.Process
        Dim procesos() As System.Diagnostics.Process
        procesos = System.Diagnostics.Process.GetProcessesByName(procName)
        ' principio del bloque

        Try
            For Each p In procesos
                p.CloseMainWindow()
                ' The waits run one after another, so three unresponsive processes can take up to
                ' 30 seconds.
                p.WaitForExit(10000)
            Next

        Catch enr As NullReferenceException
            ' trata una referencia nula

        End Try

    End Sub

    ''' <summary>
    ''' True only for code points 65-90 and 97-122, so accented letters such as É give False; AscW
    ''' reads only the first character and throws on an empty string.
    ''' </summary>
    Public Shared Function EsLetra(ByVal Letra As String) As Boolean

        Return (AscW(Letra) >= 65 And AscW(Letra) <= 90) Or (AscW(Letra) >= 97 And AscW(Letra) <= 122)

    End Function

End Class
