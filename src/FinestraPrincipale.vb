''' <summary>
''' The main window. It creates the 58 controls in the order of AzioniComuniItalia's Ctr contract,
''' hands them over with the Support folder, and wires each event to the handler that recomputes.
''' Every control is named as the field that receives it.
''' </summary>
Public Class FinestraPrincipale
    Inherits Form

    ''' <summary>
    ''' The calculation state for the site; the larger program reads its results through it.
    ''' </summary>
    Public Azioni As AzioniComuniItalia
    ''' <summary>
    ''' Every control placed by Aggiungi is appended here in creation order, so a control's position
    ''' in this list is its index in the array handed to AzioniComuniItalia; the caption labels are
    ''' not added here, so they never shift those indices.
    ''' </summary>
    Private ReadOnly Ctr As New List(Of Control)

    ''' <summary>
    ''' The order of the Aggiungi, Combo and Risultato calls up to the construction of Azioni fixes
    ''' indices 0 to 57. A control moved, inserted or removed before that point changes the index of
    ''' every control after it.
    ''' </summary>
    Sub New()
        Text = "Pericolosità sismica, vento e neve"
        ClientSize = New Size(960, 640)
        ' The tabs start at y = 150, which leaves the strip above them for the site controls
        ' placed on the form itself (search, coordinates, region, province).
        Dim schede As New TabControl With {.Location = New Point(8, 150), .Size = New Size(944, 482)}
        Dim sisma As New TabPage("Sisma"), vento As New TabPage("Vento"), neve As New TabPage("Neve")
        schede.TabPages.AddRange({sisma, vento, neve})
        ' Each group of radio buttons alone in its own container.
        Dim categorie As New GroupBox With {.Text = "Categoria del sito", .Location = New Point(330, 80), .Size = New Size(200, 110)}
        Dim ritorno As New GroupBox With {.Text = "Periodo di ritorno", .Location = New Point(330, 200), .Size = New Size(200, 110)}
        vento.Controls.AddRange({categorie, ritorno})
        Controls.Add(schede)

        ' Ctr 0 to 22
        Dim cmb_tipoCostruzione = Combo("cmb_tipoCostruzione", sisma, "Tipo di costruzione", 10, 10, "Tipo 1", "Tipo 2", "Tipo 3")
        Risultato("lbl_descrizioneTipoCostruzione", sisma, "", 290, 8, 600, 30)
        Dim cmb_classeEdificio = Combo("cmb_classeEdificio", sisma, "Classe d'uso", 10, 45, "Classe I", "Classe II", "Classe III", "Classe IV")
        Risultato("lbl_descrizioneclasseEdificio", sisma, "", 290, 43, 600, 100)
        ' The box keeps the default editable style so a name can be typed into it. The Control
        ' returned by Aggiungi is narrowed back to ComboBox by the declared type.
        Dim cmb_comune As ComboBox = Aggiungi(New ComboBox, "cmb_comune", Me, "Cerca comune (Invio)", 10, 10, 200)
        Risultato("lbl_latitudine", Me, "Latitudine", 400, 10)
        Risultato("lbl_longitudine", Me, "Longitudine", 680, 10)
        Dim quadranti() As String = {"SO", "SE", "NO", "NE"}
        For n As Integer = 1 To 4
            ' Rows run from y = 178 for n = 1 to y = 262 for n = 4. The labels take the suffix 1
            ' to 4 in the order SO, SE, NO, NE.
            Risultato("lbl_puntoReticolo" & n, sisma, "Nodo " & quadranti(n - 1) & " (id, lon, lat)", 10, 150 + 28 * n, 190)
        Next
        ' With its caption, the combo itself lands at x = 490 + 170 = 660.
        Dim cmb_TipoSuolo = Combo("cmb_TipoSuolo", sisma, "Categoria di suolo", 490, 178, "A", "B", "C", "D", "E")
        Dim cmb_catTopog = Combo("cmb_catTopog", sisma, "Categoria topografica", 490, 206, "T1", "T2", "T3", "T4")
        Dim txt_q As TextBox = Aggiungi(New TextBox, "txt_q", sisma, "Fattore di struttura q", 490, 234, 60)
        For n As Integer = 1 To 4
            ' There is no caption, so each distance label sits at x = 380 on the same row as its
            ' node label.
            Risultato("lbl_distReticolo" & n, sisma, "", 380, 150 + 28 * n, 90)
        Next
        Aggiungi(New ListView, "lsv_parametriSisma", sisma, "", 10, 296, 270, 150)
        Aggiungi(New ListView, "lsv_parametriSisma1", sisma, "", 290, 296, 580, 150)
        Risultato("lbl_VN", sisma, "Vita nominale VN [anni]", 10, 80)
        Risultato("lbl_CU", sisma, "Coefficiente d'uso CU", 10, 108)
        Risultato("lbl_VR", sisma, "Periodo di riferimento VR", 10, 136)

        ' Ctr 23 to 40: the site and the wind
        Risultato("lbl_Regione", Me, "Regione", 400, 38)
        Risultato("lbl_Provincia", Me, "Provincia", 680, 38)
        Risultato("lbl_Altitudine", Me, "Altitudine [m]", 400, 66)
        Dim cmb_Rugosità = Combo("cmb_Rugosità", vento, "Classe di rugosità", 10, 10, "A", "B", "C", "D")
        Risultato("lbl_rugosità", vento, "", 290, 8, 600, 60)
        Aggiungi(New PictureBox With {.SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle}, "Pbx_categoria", vento, "", 10, 80, 300, 240)
        Dim rdb_categoria As New List(Of RadioButton)
        For n As Integer = 1 To 6
            ' Three buttons per column. For example, n = 5 gives (5 - 1) \ 3 = 1, so x = 105, and
            ' (5 - 1) Mod 3 = 1, so y = 48. Buttons 1 to 3 stack at x = 15 and buttons 4 to 6 at x
            ' = 105.
            rdb_categoria.Add(Aggiungi(New RadioButton With {.Text = n.ToString}, "rdb_" & n, categorie, "", 15 + 90 * ((n - 1) \ 3), 20 + 28 * ((n - 1) Mod 3), 80))
        Next
        Risultato("lbl_velocitaRif", vento, "Velocità rif. vb [m/s]", 570, 220)
        Risultato("lbl_pressioneCinetica", vento, "Pressione cinetica qb [N/m²]", 570, 248)
        Risultato("lbl_pressioneFinale", vento, "Pressione del vento p [daN/m²]", 570, 276)
        ' The three coefficient boxes are kept in a list so that one loop further down can wire
        ' all of them to the same handler.
        Dim coefficienti As New List(Of TextBox) From {
            Aggiungi(New TextBox, "Txt_esposTop", vento, "Coeff. topografico ct", 570, 80, 60),
            Aggiungi(New TextBox, "txt_coeffForma", vento, "Coeff. di forma cp", 570, 108, 60),
            Aggiungi(New TextBox, "txt_coeffDinamico", vento, "Coeff. dinamico cd", 570, 136, 60)}

        ' Ctr 41 to 46: the snow
        Dim cmb_Cesposizione = Combo("cmb_Cesposizione", neve, "Coeff. di esposizione Ce", 10, 10, "0.9", "1", "1.1")
        Risultato("lbl_Cesposizione", neve, "", 290, 8, 600, 40)
        Dim txt_ang As TextBox = Aggiungi(New TextBox, "txt_ang", neve, "Angolo della falda [°]", 10, 60, 60)
        Risultato("lbl_qsk", neve, "Carico al suolo qsk [daN/m²]", 10, 158)
        Risultato("lbl_mu", neve, "Coeff. di forma μ1", 10, 186)
        Risultato("lbl_qneve", neve, "Carico della neve qs [daN/m²]", 10, 214)

        ' Ctr 47 to 57: the text search, own coordinates and altitude, return period, snow zone
        Dim txt_comune As TextBox = Aggiungi(New TextBox, "txt_comune", Me, "Comune (ricerca diretta)", 10, 38, 200)
        ' The list starts hidden and sits at (180, 60) on the form, covering the own-longitude box
        ' that also starts at x = 180.
        Dim lsb_comune As ListBox = Aggiungi(New ListBox With {.Visible = False}, "lsb_comune", Me, "", 180, 60, 200, 100)
        Dim chk_coordinate As CheckBox = Aggiungi(New CheckBox With {.Text = "Usa le coordinate proprie"}, "chk_coordinate", Me, "", 10, 122, 200)
        Dim txt_Longitudine As TextBox = Aggiungi(New TextBox, "txt_Longitudine", Me, "Longitudine propria", 10, 66, 90)
        Dim txt_latitudine As TextBox = Aggiungi(New TextBox, "txt_latitudine", Me, "Latitudine propria", 10, 94, 90)
        Dim chk_altitudine As CheckBox = Aggiungi(New CheckBox With {.Text = "Altitudine propria [m]"}, "chk_altitudine", neve, "", 10, 88, 170)
        Dim txt_altitudine As TextBox = Aggiungi(New TextBox, "txt_altitudine", neve, "", 180, 88, 60)
        Dim rdb_ritorno As New List(Of RadioButton)
        ' The periods are added in the order 50, 10, 5, so they get indices 54, 55 and 56. Count
        ' is read before each Add, which gives y = 20, 48 and 76.
        For Each anni As Integer In {50, 10, 5}
            rdb_ritorno.Add(Aggiungi(New RadioButton With {.Text = anni & " anni"}, "rdb_vento_Pritorno" & anni, ritorno, "", 15, 20 + 28 * rdb_ritorno.Count, 150))
        Next
        Risultato("lbl_zonaNeve", neve, "Zona", 10, 130, 200)
        ' The list overlaps the tab control (which starts at y = 150) and the coordinate controls
        ' below the search box, so it is raised above them.
        lsb_comune.BringToFront()

        ' BaseDirectory is the executable's folder, also when a test host loads the program.
        Azioni = New AzioniComuniItalia(Ctr.ToArray, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Support") & IO.Path.DirectorySeparatorChar)

        ' Not in Ctr: the displacement and the building height, read from public fields.
        Dim txt_spostamento As TextBox = Aggiungi(New TextBox, "txt_spostamento", sisma, "Spostamento (T1 = 2√s)", 490, 262, 60)
        Dim txt_altezza As TextBox = Aggiungi(New TextBox, "txt_altezza", vento, "Altezza edificio [m]", 570, 164, 60)

        ' The With expression is evaluated once, and every lambda below calls that instance, even
        ' if the Azioni field is later assigned another object.
        With Azioni
            AddHandler cmb_tipoCostruzione.SelectedIndexChanged, Sub() .Azioni_TipoCotruzione()
            AddHandler cmb_classeEdificio.SelectedIndexChanged, Sub() .Azioni_ClasseEdificio()
            ' Every key typed is forwarded, not only Enter; Azioni_Key receives the character
            ' alone.
            AddHandler cmb_comune.KeyPress, Sub(s, e) .Azioni_Key(e.KeyChar)
            ' Not SelectedIndexChanged: Items.Clear() in the search raises it.
            AddHandler cmb_comune.SelectionChangeCommitted, Sub() .Azioni_Comuni()
            ' Soil category and topographic category both recompute through the same method.
            AddHandler cmb_TipoSuolo.SelectedIndexChanged, Sub() .azioni_suolo()
            AddHandler cmb_catTopog.SelectedIndexChanged, Sub() .azioni_suolo()
            AddHandler txt_q.TextChanged, Sub() .azioni_q()
            ' The public field is assigned before the seismic recomputation is called, on every
            ' keystroke.
            AddHandler txt_spostamento.TextChanged, Sub()
                                                        .spost = TxtToSng(txt_spostamento.Text)
                                                        .CalcolaParametriSisma_1()
                                                    End Sub
            AddHandler cmb_Rugosità.SelectedIndexChanged, Sub() .azioni_rugosità()
            ' A radio button raises CheckedChanged when it is unchecked too: only the checked one calls.
            For Each rdb As RadioButton In rdb_categoria
                AddHandler rdb.CheckedChanged, Sub(s, e) If CType(s, RadioButton).Checked Then .Vento_azioni_categoria()
            Next
            For Each rdb As RadioButton In rdb_ritorno
                ' The same Checked filter as for the categories, so only the newly chosen period
                ' triggers the call.
                AddHandler rdb.CheckedChanged, Sub(s, e) If CType(s, RadioButton).Checked Then .vento_PeriodoRitorno()
            Next
            For Each txt As TextBox In coefficienti
                AddHandler txt.TextChanged, Sub() .azioniCoeff()
            Next
            ' Same pattern as the displacement: the height field is assigned first, then the wind
            ' is recomputed.
            AddHandler txt_altezza.TextChanged, Sub()
                                                    .Hedi = TxtToSng(txt_altezza.Text)
                                                    .calcolaVento()
                                                End Sub
            AddHandler cmb_Cesposizione.SelectedIndexChanged, Sub() .azioniEsposizioneNeve()
            AddHandler txt_ang.TextChanged, Sub() .azioniAngolo()
            AddHandler txt_comune.KeyPress, Sub(s, e) .Azioni_KeyTXT(e.KeyChar)
            ' A click reaches Azioni_ComuniTXT whether or not an item is selected.
            AddHandler lsb_comune.Click, Sub() .Azioni_ComuniTXT()
        End With

        ' Own coordinates: on checking the box, or on Enter in either text box while it is checked.
        Dim coordinate As Action = Sub() If chk_coordinate.Checked Then Azioni.azioni_coordinate(TxtToSng(txt_Longitudine.Text), TxtToSng(txt_latitudine.Text))
        ' Unchecking also raises CheckedChanged, but the action then does nothing, so the last
        ' computed position stays in place.
        AddHandler chk_coordinate.CheckedChanged, Sub() coordinate()
        ' Only Enter recomputes; editing the text alone leaves the nodes as they are.
        AddHandler txt_Longitudine.KeyPress, Sub(s, e) If e.KeyChar = ChrW(Keys.Enter) Then coordinate()
        AddHandler txt_latitudine.KeyPress, Sub(s, e) If e.KeyChar = ChrW(Keys.Enter) Then coordinate()
        ' Own altitude for the snow, as caricaNeve sets it.
        Dim altitudine As Action = Sub()
                                       If chk_altitudine.Checked Then
                                           ' The typed altitude is written into the current
                                           ' comune's record and overwrites the value loaded with
                                           ' it.
                                           Azioni.Comune.altitudine = TxtToSng(txt_altitudine.Text)
                                           Azioni.calcola_neve()
                                       End If
                                   End Sub
        AddHandler chk_altitudine.CheckedChanged, Sub() altitudine()
        ' Unlike the coordinates, the altitude recomputes on every change of text while the box is
        ' checked.
        AddHandler txt_altitudine.TextChanged, Sub() altitudine()
    End Sub

    ''' <summary>
    ''' Places a control with its name and, when there is one, a caption on its left, and appends
    ''' it to Ctr.
    ''' </summary>
    Private Function Aggiungi(ByVal controllo As Control, ByVal nome As String, ByVal contenitore As Control, ByVal didascalia As String, ByVal x As Integer, ByVal y As Integer, ByVal larghezza As Integer, Optional ByVal altezza As Integer = 0) As Control
        ' A caption is a 170-wide label placed 3 pixels lower to line up with the control. The
        ' control then shifts right by 170, so a combo asked at x = 10 lands at 180.
        If didascalia <> "" Then
            contenitore.Controls.Add(New Label With {.Text = didascalia, .Location = New Point(x, y + 3), .Size = New Size(170, 20)})
            x += 170
        End If
        With controllo
            .Name = nome
            .Location = New Point(x, y)
            .Width = larghezza
            ' A height of 0 keeps the control's default height; Risultato always passes at least
            ' its default of 20.
            If altezza > 0 Then .Height = altezza
        End With
        contenitore.Controls.Add(controllo)
        ' Appending here, after the control has been placed, is what assigns its index in the
        ' array passed to AzioniComuniItalia.
        Ctr.Add(controllo)
        Return controllo
    End Function

    Private Function Combo(ByVal nome As String, ByVal contenitore As Control, ByVal didascalia As String, ByVal x As Integer, ByVal y As Integer, ByVal ParamArray voci() As String) As ComboBox
        ' DropDownList rules out typed text, so SelectedIndex is either a listed item or -1 before
        ' any choice.
        Dim cmb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cmb.Items.AddRange(voci)
        Return Aggiungi(cmb, nome, contenitore, didascalia, x, y, 100)
    End Function

    ' A result: a bordered label, several lines high where a height is given.
    Private Sub Risultato(ByVal nome As String, ByVal contenitore As Control, ByVal didascalia As String, ByVal x As Integer, ByVal y As Integer, Optional ByVal larghezza As Integer = 100, Optional ByVal altezza As Integer = 20)
        ' AutoSize is off so the label keeps the given width and height, 100 × 20 by default, even
        ' when the result text is longer.
        Aggiungi(New Label With {.BorderStyle = BorderStyle.Fixed3D, .AutoSize = False}, nome, contenitore, didascalia, x, y, larghezza, altezza)
    End Sub

End Class
