''' <summary>
''' Drives an embedded web browser through a framed query page to read a taxpayer's data and
''' condition history, then saves them through BL_Persona. The constructor loads the page, stores
''' the RUC and company values, waits until the page is complete and types the RUC into the left
''' frame's search box. btnConsultar then submits that search. btnGrabar parses the main frame,
''' clicks its history button, waits for the history page, parses it and saves the record.
''' form_datPersona is the shared record that CargaFrame fills step by step and GrabaPersona reads,
''' so both parse passes must run before the save.
''' </summary>
Public Class FrmConsultaSunat
    ''' <summary>
    ''' The record built during Grabar: the Footer 0 pass replaces it with the SetPerson result, the
    ''' Histcond pass adds LstCondition, and GrabaPersona reads it.
    ''' </summary>
    Dim form_datPersona As Person
    Dim m_msgTit As String = "Consulta Sunat"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Call setDefault()
    End Sub

    Private Sub btnGrabar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGrabar.Click
        Call Grabar()
    End Sub

    Private Sub btnSalir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSalir.Click
        sisFuncion.Unload(Me)
    End Sub

    Public Sub Grabar()

        ' Gives an empty record if Validar stops the save; once parsing runs, the first CargaFrame
        ' call replaces it.
        form_datPersona = New Person
        If Not Validar() Then Return

        ' The order is required: parse the taxpayer first, then click the history button, then
        ' wait for and parse the history page, which adds to the record built by the first call.
        Call CargaFrame(sisEnum.Frame.Main, False)
        Call CargaFrame(sisEnum.Frame.Main, True)
        Call CargaFrame(sisEnum.Frame.Main, False, sisEnum.BtnFooter.Histcond)
        ' Runs only if no exception escaped the calls above, because Grabar has no Try of its own.
        Call GrabaPersona()
        Return
    End Sub

    Public Sub setDefault()
        ' Navigate returns before loading ends; the loop below waits for the page.
        Me.wbSunat.Navigate(sisConstante.UrlSunat)
        Me.wbSunat.ScriptErrorsSuppressed = True
        ' Line breaks are removed, then the value is zero-padded on the left to at least 8
        ' characters: "12345" followed by vbCrLf becomes "00012345", while an 11-character value
        ' stays as it is.
        sisVariable.GRuc = sisFuncion.SetRUC().Replace(vbCrLf, "")
        sisVariable.GRuc = sisVariable.GRuc.PadLeft(8, "0"c)
        sisVariable.Gcia = CInt(sisFuncion.SetCia())

        ' Pumps messages with no time limit, so the constructor blocks until the page is complete
        ' before the RUC is written into the left frame.
        Do
            System.Windows.Forms.Application.DoEvents()
        Loop Until wbSunat.ReadyState = WebBrowserReadyState.Complete
        CargaFrame(sisEnum.Frame.Left)
    End Sub

    Public Function Validar() As Boolean
        ' Guards both Grabar and btnHistorial against a page that is still loading.
        If wbSunat.ReadyState <> WebBrowserReadyState.Complete Then
            System.Windows.Forms.MessageBox.Show("Espera que carge la consulta web", "Sistema", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Opcion picks the frame. For the left frame, Getbutton False writes the RUC into "search1" and
    ''' True clicks the submit button of the form that holds it, which brings the result into the main
    ''' frame. For the main frame, Getbutton True clicks the history button, Footer 0 parses the
    ''' taxpayer, and Histcond waits for and parses the history.
    ''' </summary>
    Public Sub CargaFrame(ByVal Opcion As sisEnum.Frame, Optional ByVal Getbutton As Boolean = False, Optional ByVal Footer As sisEnum.BtnFooter = 0)

        Dim htmlw_Main As HtmlWindow = Me.wbSunat.Document.Window
        Dim strHTMLText As String = ""
        Dim strHTMLTextOLD As String = ""
        Dim c As Integer

        ' c only marks the first pass of the history wait loop, where the starting page is
        ' recorded.
        c = 1
        If Not wbSunat.Document Is Nothing Then
            ' Only the frame whose name matches Opcion is acted on; all other frames are skipped.
            For Each hw As HtmlWindow In htmlw_Main.Frames

                If hw.Name = "leftFrame" And Opcion = sisEnum.Frame.Left Then
                    If Not Getbutton Then
                        hw.Document.GetElementById("search1").InnerText = sisVariable.GRuc
                    Else
                        For Each htmlForm As System.Windows.Forms.HtmlElement In hw.Document.Forms
                            Dim inputs As System.Windows.Forms.HtmlElementCollection = htmlForm.GetElementsByTagName("input")
                            ' Only a form that contains the search1 input gets a click, on its
                            ' first submit input.
                            If inputs.Cast(Of System.Windows.Forms.HtmlElement).Any(Function(x) x.Id = "search1") Then
                                For Each itemElement As System.Windows.Forms.HtmlElement In inputs
                                    If itemElement.GetAttribute("type") = "submit" Then
                                        itemElement.InvokeMember("click")
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If
                ElseIf hw.Name = "mainFrame" And Opcion = sisEnum.Frame.Main Then
                    If Not Getbutton Then
                        Select Case Footer
                            Case 0
                                ' Footer 0 passes the whole body HTML of the main frame to
                                ' SetPerson.
                                strHTMLText = hw.Document.Body.OuterHtml
                                form_datPersona = sisFuncion.SetPerson(strHTMLText)
                            Case sisEnum.BtnFooter.Histcond
                                ' The first pass records the starting page. The loop ends when the
                                ' page has changed and contains "Dirección del Domicilio Fiscal",
                                ' or, after 30 seconds, once it has changed; a page still unchanged
                                ' then throws a TimeoutException.
                                Dim limite As Date = Date.Now.AddSeconds(30)
                                Do
                                    strHTMLText = hw.Document.Body.OuterHtml
                                    If c = 1 Then
                                        strHTMLTextOLD = strHTMLText
                                    End If
                                    c = c + 1
                                    System.Windows.Forms.Application.DoEvents()
                                    ' A TimeoutException is not caught here or in Grabar, so
                                    ' nothing is saved when it is thrown.
                                    If Date.Now > limite And strHTMLText = strHTMLTextOLD Then Throw New TimeoutException()
                                Loop While strHTMLText = strHTMLTextOLD Or (strHTMLText.Contains("Dirección del Domicilio Fiscal") = False And Date.Now <= limite)
                                ' SetHistoryCondition receives the record as well as the HTML, and
                                ' its result is stored on that same record.
                                form_datPersona.LstCondition = sisFuncion.SetHistoryCondition(form_datPersona, strHTMLText)
                        End Select
                    Else
                        For Each htmlForm As System.Windows.Forms.HtmlElement In hw.Document.Forms
                            If htmlForm.Name = "forminfoHist" Then
                                For Each itemElement As System.Windows.Forms.HtmlElement In htmlForm.Children
                                    ' Clicks only a submit input whose value is exactly
                                    ' "Información Histórica" inside the form forminfoHist, and
                                    ' stops at the first match in that form.
                                    If itemElement.GetAttribute("type") = "submit" AndAlso itemElement.GetAttribute("value") = "Información Histórica" Then
                                        itemElement.InvokeMember("click")
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If

                End If

            Next
        End If
    End Sub

    Public Sub GrabaPersona()

        Try
            Dim objPerson As BL_Persona = New BL_Persona
            Dim objDato As DatoRetorno
            ' The code is always 0 and each string field is trimmed. A Nothing field, or a RegTip
            ' that CInt can't convert after line breaks are removed, throws into the Catch below.
            objDato = objPerson.Insert_Persona(New Person With {.code = 0,
                                                                .Ruc = form_datPersona.Ruc.Trim,
                                                                .Name = form_datPersona.Name.Trim,
                                                                .ComertialName = form_datPersona.ComertialName.Trim,
                                                                .Direction = form_datPersona.Direction.Trim,
                                                                .Fono = form_datPersona.Fono.Trim,
                                                                .RegTip = CInt(sisFuncion.setTipoRegistro().Replace(vbCrLf, "").Trim),
                                                                .LstCondition = form_datPersona.LstCondition,
                                                                .Condition = form_datPersona.Condition.Trim,
                                                                .State = form_datPersona.State.Trim})
            ' Both outcomes show the returned message; only a true Dato closes the form, so after
            ' a false result the user can try again.
            If CBool(objDato.Dato) Then
                System.Windows.Forms.MessageBox.Show(objDato.Msg, m_msgTit, MessageBoxButtons.OK, MessageBoxIcon.Information)
                sisFuncion.Unload(Me)
            Else
                System.Windows.Forms.MessageBox.Show(objDato.Msg, m_msgTit, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            ' Any exception shows its message and closes the form, discarding the record.
            System.Windows.Forms.MessageBox.Show(ex.Message, Me.m_msgTit, MessageBoxButtons.OK, MessageBoxIcon.Information)
            sisFuncion.Unload(Me)
        End Try
    End Sub

    Private Sub FrmConsultaSunat_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        sisFuncion.Unload(Me)
    End Sub

    Private Sub btnHistorial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHistorial.Click
        If Not Validar() Then Return
        ' Only clicks the history button; nothing is parsed or saved here.
        Call CargaFrame(sisEnum.Frame.Main, True)

    End Sub

    Private Sub btnConsultar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConsultar.Click
        ' Submits the search without calling Validar, and enables saving only after that.
        Call CargaFrame(sisEnum.Frame.Left, True)
        btnGrabar.Enabled = True
    End Sub
End Class
