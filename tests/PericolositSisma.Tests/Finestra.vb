''' <summary>
''' I lavori del programma, ciascuno attraverso una nuova finestra principale e i suoi controlli.
''' </summary>
Public Class Finestra

    ' Il testo di un controllo, con il punto decimale qualunque sia la cultura.
    Private Shared Function Testo(ByVal finestra As Form, ByVal nome As String) As String
        ' Labels may be formatted with the current culture, so a comma is turned into a dot before
        ' comparison.
        Return Ctl(Of Control)(finestra, nome).Text.Replace(","c, "."c)
    End Function

    Private Shared Sub Scegli(ByVal finestra As Form, ByVal nome As String, ByVal indice As Integer)
        ' Setting SelectedIndex raises SelectedIndexChanged, which runs the window's handlers as a
        ' user choice would; -1 clears the choice.
        Ctl(Of ComboBox)(finestra, nome).SelectedIndex = indice
    End Sub

    Private Shared Sub Scrivi(ByVal finestra As Form, ByVal nome As String, ByVal valore As String)
        ' Setting Text raises TextChanged, so text boxes recompute as if typed.
        Ctl(Of Control)(finestra, nome).Text = valore
    End Sub

    ' CheckBox o RadioButton: Checked per associazione tardiva.
    Private Shared Sub Spunta(ByVal finestra As Form, ByVal nome As String)
        Dim casella As Object = Ctl(Of Control)(finestra, nome)
        ' Checked is set through late binding on Object. On a RadioButton this also unchecks the
        ' others in the same container, and both changes raise CheckedChanged.
        casella.Checked = True
    End Sub

    ' Roma, Tipo 2, Classe II, suolo e topografia, q e spostamento, come farebbe l'utente.
    Private Shared Sub SismaRoma(ByVal finestra As Form, ByVal suolo As Integer, ByVal q As String, ByVal spostamento As String)
        ScegliComune(finestra, "Rom")
        Scegli(finestra, "cmb_tipoCostruzione", 1)
        Scegli(finestra, "cmb_classeEdificio", 1)
        Scegli(finestra, "cmb_TipoSuolo", suolo)
        Scegli(finestra, "cmb_catTopog", 0)
        ' The tests call this with an empty q to check the incomplete state, and with "1.5" or "2"
        ' for the full one.
        Scrivi(finestra, "txt_q", q)
        Scrivi(finestra, "txt_spostamento", spostamento)
    End Sub

    Private Shared Sub VentoRoma(ByVal finestra As Form)
        Scegli(finestra, "cmb_Rugosità", 1)
        ' rdb_2 is the second exposure category, and rdb_vento_Pritorno50 the 50-year period.
        Spunta(finestra, "rdb_2")
        Scrivi(finestra, "Txt_esposTop", "1")
        Scrivi(finestra, "txt_coeffForma", "1")
        Scrivi(finestra, "txt_coeffDinamico", "1")
        Spunta(finestra, "rdb_vento_Pritorno50")
        Scrivi(finestra, "txt_altezza", "10")
    End Sub

    Private Shared Sub NeveRoma(ByVal finestra As Form)
        Scegli(finestra, "cmb_Cesposizione", 1)
        Scrivi(finestra, "txt_ang", "45")
        Scrivi(finestra, "txt_altitudine", "500")
        ' The box is checked last: the earlier TextChanged with "500" is ignored while it is
        ' unchecked, so the check itself applies the altitude.
        Spunta(finestra, "chk_altitudine")
    End Sub

    <Fact>
    Public Sub tipo_e_classe_danno_VN_CU_e_VR()
        ' Index 1 is Tipo 2 and index 2 is Classe III: VN = 50, CU = 1.5, VR = 50 × 1.5 = 75.
        Using finestra As New FinestraPrincipale
            Scegli(finestra, "cmb_tipoCostruzione", 1)
            Scegli(finestra, "cmb_classeEdificio", 2)
            Assert.Equal("50", Testo(finestra, "lbl_VN"))
            Assert.Equal("1.5", Testo(finestra, "lbl_CU"))
            Assert.Equal("75", Testo(finestra, "lbl_VR"))
        End Using
    End Sub

    <Fact>
    Public Sub la_ricerca_nella_casella_combinata_localizza_il_comune()
        Using finestra As New FinestraPrincipale
            ScegliComune(finestra, "Rom")
            ' StartsWith because the number of decimals the label shows is not pinned.
            Assert.StartsWith("41.893", Testo(finestra, "lbl_latitudine"))
            Assert.StartsWith("12.482", Testo(finestra, "lbl_longitudine"))
            ' I quattro nodi attorno a 12.483, 41.893: SO, SE, NO, NE.
            Assert.Equal("10032-> 12.450 - 41.850", Testo(finestra, "lbl_puntoReticolo1"))
            Assert.Equal("10033-> 12.500 - 41.850", Testo(finestra, "lbl_puntoReticolo2"))
            Assert.Equal("10035-> 12.450 - 41.900", Testo(finestra, "lbl_puntoReticolo3"))
            Assert.Equal("10036-> 12.500 - 41.900", Testo(finestra, "lbl_puntoReticolo4"))
            ' Only the NE distance is pinned, to four decimals.
            Assert.Equal("1.6217", Testo(finestra, "lbl_distReticolo4"))
            Dim parametri() As String = Righe(Ctl(Of ListView)(finestra, "lsv_parametriSisma"))
            Assert.Equal(4, parametri.Length)
            ' Row 2 is the same row the spectrum test reads as SLV.
            Assert.StartsWith("10 ", parametri(2))
            Assert.Equal("Lazio", Testo(finestra, "lbl_Regione"))
            ' The province is shown in parentheses.
            Assert.Equal("(Roma)", Testo(finestra, "lbl_Provincia"))
            Assert.Equal("20", Testo(finestra, "lbl_Altitudine"))
            Assert.Equal("Zona III", Testo(finestra, "lbl_zonaNeve"))
            ' Una nuova ricerca svuota la scelta: una conferma senza selezione non cambia il comune.
            Dim cmb As ComboBox = Ctl(Of ComboBox)(finestra, "cmb_comune")
            cmb.Text = "Mil"
            Solleva(cmb, "OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Enter)))
            ' The commit arrives with no item selected after the new search, and the latitude and
            ' region must still be Rome's.
            Solleva(cmb, "OnSelectionChangeCommitted", EventArgs.Empty)
            Assert.StartsWith("41.893", Testo(finestra, "lbl_latitudine"))
            Assert.Equal("Lazio", Testo(finestra, "lbl_Regione"))
        End Using
    End Sub

    <Fact>
    Public Sub la_ricerca_nella_casella_di_testo_da_gli_stessi_risultati()
        ' One window is driven through the text search and compared label by label with a second
        ' window driven through the combo box.
        Using finestra As New FinestraPrincipale, confronto As New FinestraPrincipale
            ScegliComune(confronto, "Rom")
            Dim txt As TextBox = Ctl(Of TextBox)(finestra, "txt_comune")
            Dim lsb As ListBox = Ctl(Of ListBox)(finestra, "lsb_comune")
            ' Visible dice True solo se la finestra stessa è visibile.
            finestra.Show()
            Assert.False(lsb.Visible)
            txt.Text = "Ro"
            ' Only the key event is raised; the text "Ro" is set beforehand, and the list must
            ' show Roma alone.
            Solleva(txt, "OnKeyPress", New KeyPressEventArgs("m"c))
            Assert.True(lsb.Visible)
            Assert.Equal({"Roma"}, lsb.Items.Cast(Of String).ToArray)
            lsb.SelectedIndex = 0
            Solleva(lsb, "OnClick", EventArgs.Empty)
            Assert.False(lsb.Visible)
            ' After the click the box shows the name followed by the province code.
            Assert.Equal("Roma(RM)", txt.Text)
            For Each nome As String In {"lbl_latitudine", "lbl_puntoReticolo1", "lbl_distReticolo3", "lbl_Regione", "lbl_Provincia", "lbl_Altitudine", "lbl_zonaNeve"}
                Assert.Equal(Testo(confronto, nome), Testo(finestra, nome))
            Next
            Assert.Equal(Righe(Ctl(Of ListView)(confronto, "lsv_parametriSisma")), Righe(Ctl(Of ListView)(finestra, "lsv_parametriSisma")))
            ' Il tasto seguente rifà l'elenco senza selezione: un clic nel vuoto non cambia il comune.
            Solleva(txt, "OnKeyPress", New KeyPressEventArgs("x"c))
            Assert.Equal(-1, lsb.SelectedIndex)
            Solleva(lsb, "OnClick", EventArgs.Empty)
            Assert.Equal("Roma(RM)", txt.Text)
            Assert.Equal(Testo(confronto, "lbl_latitudine"), Testo(finestra, "lbl_latitudine"))
        End Using
    End Sub

    <Fact>
    Public Sub le_coordinate_proprie_spostano_i_nodi()
        Using finestra As New FinestraPrincipale
            ScegliComune(finestra, "Rom")
            ' Coordinates typed with the box unchecked must leave the nodes of Rome unchanged.
            Scrivi(finestra, "txt_Longitudine", "12.53")
            Scrivi(finestra, "txt_latitudine", "41.93")
            Assert.Equal("10032-> 12.450 - 41.850", Testo(finestra, "lbl_puntoReticolo1"))
            Spunta(finestra, "chk_coordinate")
            ' Rounded down to the 0.05 grid, 12.53 and 41.93 give 12.50 and 41.90, so the SO node
            ' becomes 10036.
            Assert.Equal("10036-> 12.500 - 41.900", Testo(finestra, "lbl_puntoReticolo1"))
            ' Invio in una delle due caselle, con la spunta, ricalcola.
            Scrivi(finestra, "txt_latitudine", "41.88")
            Solleva(Ctl(Of TextBox)(finestra, "txt_latitudine"), "OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Enter)))
            ' 12.53 and 41.88 round down to 12.50 and 41.85, giving node 10033.
            Assert.Equal("10033-> 12.500 - 41.850", Testo(finestra, "lbl_puntoReticolo1"))
            Scrivi(finestra, "txt_Longitudine", "12.48")
            Solleva(Ctl(Of TextBox)(finestra, "txt_Longitudine"), "OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Enter)))
            ' 12.48 and 41.88 round down to 12.45 and 41.85, giving node 10032.
            Assert.Equal("10032-> 12.450 - 41.850", Testo(finestra, "lbl_puntoReticolo1"))
        End Using
    End Sub

    <Fact>
    Public Sub un_punto_accanto_a_un_nodo_ne_prende_i_valori()
        Using finestra As New FinestraPrincipale
            ' Tipo 2 e Classe II: lo SLV ha periodo di ritorno 475.
            Scegli(finestra, "cmb_tipoCostruzione", 1)
            Scegli(finestra, "cmb_classeEdificio", 1)
            Scrivi(finestra, "txt_Longitudine", "12.5002")
            Scrivi(finestra, "txt_latitudine", "41.9002")
            Spunta(finestra, "chk_coordinate")
            With finestra.Azioni.QuadReticolo
                ' Il nodo a sud-ovest, a 30 m; gli altri a più di 4 km.
                Assert.Equal("10036", .p1.id)
                ' The node's ag475 is divided by 10 before comparison, with a tolerance of ±0.002.
                Assert.InRange(.punto.ag_SLV, .p1.ag475 / 10 - 0.002, .p1.ag475 / 10 + 0.002)
                Assert.InRange(.punto.Fo_SLV, .p1.Fo475 - 0.005, .p1.Fo475 + 0.005)
                Assert.InRange(.punto.Tcò_SLV, .p1.Tc475 - 0.002, .p1.Tc475 + 0.002)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub suolo_topografia_q_e_spostamento_danno_lo_spettro()
        Using finestra As New FinestraPrincipale
            ' Suolo A e T2: S = 1.2, Tc = Tc*; T1 = 2 * √0.01 = 0.2 cade sul plateau, dove
            ' Se = ag * S * Fo / q.
            SismaRoma(finestra, 0, "2", "0.01")
            Scegli(finestra, "cmb_catTopog", 1)
            Dim spettro() As String = Righe(Ctl(Of ListView)(finestra, "lsv_parametriSisma1"))
            Assert.Equal(4, spettro.Length)
            Assert.StartsWith("0.200 ", spettro(2).Replace(","c, "."c))
            Assert.Contains(" 1.200 1.200 ", spettro(2).Replace(","c, "."c))
            ' Fields 2 and 3 of the SLV row enter the expected values in the places of ag and Fo.
            Dim slv() As String = Righe(Ctl(Of ListView)(finestra, "lsv_parametriSisma"))(2).Replace(","c, "."c).Split(" "c)
            Dim azioni As AzioniComuniItalia = finestra.Azioni
            ' The default indexer by limit state gives the spectral value divided by q; Se_q1 is
            ' the same value with q = 1.
            Assert.Equal(Val(slv(2)) * 1.2 * Val(slv(3)) / 2, azioni(AzioniComuniItalia.stato.SLV), 4)
            Assert.Equal(Val(slv(2)) * 1.2 * Val(slv(3)), azioni.Se_q1(AzioniComuniItalia.stato.SLV), 4)
        End Using
    End Sub

    <Fact>
    Public Sub rugosità_categoria_coefficienti_periodo_e_altezza_danno_la_pressione_del_vento()
        Using finestra As New FinestraPrincipale
            ScegliComune(finestra, "Rom")
            VentoRoma(finestra)
            ' Zona 3: vb = 27; Tr 50: cr = 1.0007, qb = 0.625 * 27.02² = 456; esposizione III a 10 m:
            ' ce = 0.2² * ln(100) * (7 + ln(100)) = 2.138, p = 975.4 N/m² = 98 daN/m².
            Assert.Equal("27.00", Testo(finestra, "lbl_velocitaRif"))
            Assert.Equal("456", Testo(finestra, "lbl_pressioneCinetica"))
            Assert.Equal("98", Testo(finestra, "lbl_pressioneFinale"))
            ' Tr 10: cr = 0.903, qb = 372.
            Spunta(finestra, "rdb_vento_Pritorno10")
            Assert.Equal("372", Testo(finestra, "lbl_pressioneCinetica"))
            Assert.Equal("79", Testo(finestra, "lbl_pressioneFinale"))
        End Using
    End Sub

    <Fact>
    Public Sub esposizione_angolo_e_altitudine_propria_danno_il_carico_della_neve()
        Using finestra As New FinestraPrincipale
            ScegliComune(finestra, "Rom")
            Scegli(finestra, "cmb_Cesposizione", 1)
            Scrivi(finestra, "txt_ang", "45")
            ' Zona III sotto i 200 m: qsk = 60; a 45° mu = 0.4; Ce = 1.
            Assert.Equal("60", Testo(finestra, "lbl_qsk"))
            Assert.Equal("0.40", Testo(finestra, "lbl_mu"))
            ' 60 × 0.4 × 1 = 24.
            Assert.Equal("24", Testo(finestra, "lbl_qneve"))
            ' A 500 m: qsk = 51 * (1 + (500 / 481)²) = 106.1.
            NeveRoma(finestra)
            Assert.Equal("106", Testo(finestra, "lbl_qsk"))
            ' 106.1 × 0.4 = 42.4, shown as 42.
            Assert.Equal("42", Testo(finestra, "lbl_qneve"))
            Scrivi(finestra, "txt_altitudine", "1000")
            ' At 1000 m: 51 × (1 + (1000 / 481)²) = 51 × 5.32 = 271.
            Assert.Equal("271", Testo(finestra, "lbl_qsk"))
        End Using
    End Sub

    <Fact>
    Public Sub gli_stati_sono_veri_solo_con_tutti_i_dati()
        Using finestra As New FinestraPrincipale
            Dim azioni As AzioniComuniItalia = finestra.Azioni
            ' With an empty q the seismic state stays false even though every other input is
            ' given.
            SismaRoma(finestra, 1, "", "0.04")
            Assert.False(azioni.statoSisma)
            Scrivi(finestra, "txt_q", "1.5")
            Assert.True(azioni.statoSisma)

            VentoRoma(finestra)
            Assert.True(azioni.statoVento)
            ' Emptying a single wind coefficient makes the wind state false again.
            Scrivi(finestra, "txt_coeffDinamico", "")
            Assert.False(azioni.statoVento)

            NeveRoma(finestra)
            Assert.True(azioni.statoNeve)
            ' Index -1 clears the exposure choice, and the snow state falls to false.
            Scegli(finestra, "cmb_Cesposizione", -1)
            Assert.False(azioni.statoNeve)
        End Using
    End Sub

    <Fact>
    Public Sub i_caricamenti_ripristinano_un_impianto_e_i_record_Var_ne_portano_i_risultati()
        ' One window is filled through its controls; the other is restored only through the Carica
        ' calls, and the results of the two must match.
        Using finestra As New FinestraPrincipale, ripristino As New FinestraPrincipale
            SismaRoma(finestra, 1, "1.5", "0.04")
            VentoRoma(finestra)
            NeveRoma(finestra)
            With ripristino.Azioni
                .CaricaSisma(1, 1, "roma", 1, 0, 1.5, 0.04, False, 0, 0, 0, 0)
                ' The height is assigned directly before caricaVento, as the window's txt_altezza
                ' handler does.
                .Hedi = 10
                .caricaVento(1, 1, 1, 1, 2, 50)
                .caricaNeve(1, 45, True, 500, 20)
            End With
            For Each lsv As String In {"lsv_parametriSisma", "lsv_parametriSisma1"}
                Assert.Equal(Righe(Ctl(Of ListView)(finestra, lsv)), Righe(Ctl(Of ListView)(ripristino, lsv)))
            Next
            Assert.Equal("Roma(RM)", Testo(ripristino, "txt_comune"))
            For Each nome As String In {"lbl_VR", "lbl_Regione", "lbl_pressioneFinale", "lbl_qsk", "lbl_qneve"}
                Assert.Equal(Testo(finestra, nome), Testo(ripristino, nome))
            Next
            With ripristino.Azioni
                Assert.Equal("Roma", .Var_generali.comune)
                Assert.Equal(.Se(AzioniComuniItalia.stato.SLV), .Var_sisma.Qret.punto.Se_SLV)
                ' pressioneVento_p is in N/m²; divided by 10 it gives the 97.5 daN/m² behind the
                ' label's 98.
                Assert.Equal(CSng(97.544), CSng(.Var_vento.pressioneVento_p) / 10, 2)
                Assert.Equal(42.443, CSng(.Ver_neve.qneve), 2)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub lo_spettro_segue_i_tratti_del_periodo_fuori_dal_plateau()
        Using finestra As New FinestraPrincipale
            SismaRoma(finestra, 0, "2", "0.01")
            Dim azioni As AzioniComuniItalia = finestra.Azioni
            With azioni.QuadReticolo.punto
                ' The plateau value with q = 2 is the base for the two branches beyond Tc.
                Dim plateau As Double = .ag_SLV * .S_SLV * .Fo_SLV / 2
                ' T1 prima di Tb, tra Tc e Td, oltre Td; il plateau è nel test dello spettro.
                For Each T1 As Double In {0.05, 1, 3}
                    Dim atteso As Double
                    Select Case T1
                        Case 0.05
                            atteso = .ag_SLV * .S_SLV * (T1 / .Tb_SLV * .Fo_SLV / 2 + (1 - T1 / .Tb_SLV))
                        Case 1
                            atteso = plateau * .Tc_SLV / T1
                        Case 3
                            atteso = plateau * .Tc_SLV * .Td_SLV / T1 ^ 2
                    End Select
                    ' The displacement is set to (T1 / 2)² so that T1 = 2√s gives back T1: 0.05 →
                    ' 0.000625, 1 → 0.25, 3 → 2.25.
                    Scrivi(finestra, "txt_spostamento", (T1 / 2) ^ 2)
                    Assert.Equal(atteso, azioni(AzioniComuniItalia.stato.SLV), 4)
                Next
            End With
        End Using
    End Sub

    <Fact>
    Public Sub il_fattore_di_suolo_resta_nei_limiti_della_categoria()
        Using finestra As New FinestraPrincipale
            ' L'Aquila, Tipo 3, Classe IV, suolo D: ss = 2.4 - 1.5 * Fo * ag tra 0.9 e 1.8; SLO ha ag
            ' basso, SLC alto.
            ScegliComune(finestra, "L'A")
            Scegli(finestra, "cmb_tipoCostruzione", 2)
            Scegli(finestra, "cmb_classeEdificio", 3)
            Scegli(finestra, "cmb_catTopog", 0)
            Scrivi(finestra, "txt_q", "1")
            Scegli(finestra, "cmb_TipoSuolo", 3)
            With finestra.Azioni.QuadReticolo.punto
                ' SLO is clipped at the upper limit 1.8, and SLC at the lower limit 0.9.
                Assert.Equal(1.8F, .ss_SLO)
                Assert.Equal(0.9F, .ss_SLC)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub una_combinazione_non_prevista_lo_dice_e_non_cambia_i_coefficienti()
        Using finestra As New FinestraPrincipale
            ScegliComune(finestra, "Rom")
            VentoRoma(finestra)
            ' Rugosità A is index 0.
            Scegli(finestra, "cmb_Rugosità", 0)
            Dim pressione As String = Testo(finestra, "lbl_pressioneFinale")
            ' Zona 3, rugosità A, categoria 1: non prevista.
            Assert.Equal(1, ChiudiMessaggi(Sub() Spunta(finestra, "rdb_1")))
            Assert.Equal(AzioniComuniItalia.ClCategoria.X, finestra.Azioni.vento.esposizione)
            ' The displayed pressure is left as it was before the rejected choice.
            Assert.Equal(pressione, Testo(finestra, "lbl_pressioneFinale"))
        End Using
        Using punto As New FinestraPrincipale
            ' Un punto proprio senza comune non ha regione: zona 9, dove C con la categoria 2 è I.
            Scrivi(punto, "txt_Longitudine", "12.53")
            Scrivi(punto, "txt_latitudine", "41.93")
            Spunta(punto, "chk_coordinate")
            ' With no comune chosen, the wind zone falls to 9.
            Assert.Equal(9S, punto.Azioni.vento.zona)
            Spunta(punto, "rdb_2")
            ' Rugosità C is index 2; with category 2 in zone 9 no message is shown.
            Assert.Equal(0, ChiudiMessaggi(Sub() Scegli(punto, "cmb_Rugosità", 2)))
            Assert.Equal(AzioniComuniItalia.ClCategoria.I, punto.Azioni.vento.esposizione)
        End Using
    End Sub

End Class
