Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization
''' <summary>
''' Holds the whole calculation state for one site: the municipality archive and the seismic grid
''' loaded from binary files, the four grid nodes around the site, the interpolated seismic
''' parameters, the wind and snow values, and the form controls it reads from and writes to. The UI
''' constructor wires the controls and loads the archives. Event handlers then call the Azioni_* and
''' azioni_* methods, which recompute and finish in caricaVariabiliOut, whose copies the Var_*
''' properties expose. The Short constructor instead runs one archive-building step from
''' spreadsheets.
''' </summary>
<Serializable()> _
Public Class AzioniComuniItalia
    ''' <summary>
    ''' Field initializers run before either constructor body, so Dir_supporto and Dir_dati are
    ''' first built from the executable folder. The UI constructor later overwrites Dir_supporto but
    ''' leaves Dir_dati pointing under the startup path, which is where the import steps look.
    ''' </summary>
    Public Dir_applicazione As String = Application.StartupPath
    Public Dir_supporto As String = Dir_applicazione & "\Support\"
    Public Dir_dati As String = Dir_supporto & "Database 2018\"
    ''' <summary>
    ''' Set to True only after a grid search has filled QuadReticolo's four corner nodes.
    ''' CalcolaParametriSisma skips the interpolation while it is False, so choosing the building
    ''' type or class before a municipality only updates the reference period.
    ''' </summary>
    Public flagComune As Boolean


    ''' <summary>
    ''' Wind inputs and results. Zone constants come from AzioniLocalitàVento, exposure constants
    ''' from Vento_azioni_categoria and coefficients from azioniCoeff; calcolaVento combines them
    ''' into the pressure.
    ''' </summary>
    Public vento As structVento
    ''' <summary>
    ''' Snow inputs and results, filled by azioniEsposizioneNeve, azioniAngolo and calcola_neve.
    ''' </summary>
    Public Neve As structNeve
#Region " archivio comuni"
    ''' <summary>
    ''' Full municipality archive deserialized by caricaArchiviComuni. The arrays in this class are
    ''' filled with ReDim Preserve starting at index 1, so slot 0 is an empty default entry and
    ''' every search loop starts at 1.
    ''' </summary>
    Public coordinate() As structCoordinate
    Public coordinateTMP() As structCoordinate
    ''' <summary>
    ''' Municipalities whose name starts with the typed text, rebuilt on each search. Slot 0 is left
    ''' empty so that comunisel(k) matches list index k - 1, which is why the handlers add 1 to
    ''' SelectedIndex.
    ''' </summary>
    Public comunisel() As structCoordinate
    ''' <summary>
    ''' Currently selected municipality. Its region code, province code and altitude drive the wind
    ''' zone, the snow zone and the general output record.
    ''' </summary>
    Public Comune As structCoordinate
    ''' <summary>
    ''' Scratch array used only by the spreadsheet import routines.
    ''' </summary>
    Public comuniTMP() As structCoordinate

    ''' <summary>
    ''' Seismic hazard grid nodes, 1-based like the archive. Each node carries ag, Fo and Tc for
    ''' nine return periods from 30 to 2475.
    ''' </summary>
    Public pericolosità() As structPericolosità
#End Region

#Region "controls"
    Private txt_spostamento As TextBox
    Private cmb_tipoCostruzione As ComboBox
    Private lbl_descrizioneTipoCostruzione As Label
    Private cmb_classeEdificio As ComboBox
    Private lbl_descrizioneclasseEdificio As Label
    Private lbl_VN As Label
    Private lbl_CU As Label
    Private lbl_VR As Label

    ''' <summary>
    ''' The combo box and the txt_comune/lsb_comune pair are two alternative ways of searching the
    ''' archive; both fill comunisel and both lead to the same four-quadrant grid search.
    ''' </summary>
    Private cmb_comune As ComboBox
    Private lbl_latitudine As Label
    Private lbl_longitudine As Label
    Private lbl_puntoReticolo1 As Label
    Private lbl_puntoReticolo2 As Label
    Private lbl_puntoReticolo3 As Label
    Private lbl_puntoReticolo4 As Label
    Private lbl_distReticolo1 As Label
    Private lbl_distReticolo2 As Label
    Private lbl_distReticolo3 As Label
    Private lbl_distReticolo4 As Label

    Private cmb_TipoSuolo As ComboBox
    Private cmb_catTopog As ComboBox
    Private txt_q As TextBox

    ''' <summary>
    ''' The first list view receives the interpolated ag, Fo and Tc* per limit state from
    ''' compilaTabella; the second receives the spectrum values from compilaTabellaFin.
    ''' </summary>
    Private lsv_parametriSisma As ListView
    Private lsv_parametriSisma1 As ListView
    Private txt_comune As TextBox
    Private lsb_comune As ListBox
    Private txt_Longitudine As TextBox
    Private txt_latitudine As TextBox
    Private chk_coordinate As CheckBox


    Private lbl_Regione As Label
    Private lbl_Provincia As Label
    Private lbl_Altitudine As Label
    Private cmb_Rugosità As ComboBox
    Private lbl_rugosità As Label
    Private Pbx_categoria As PictureBox
    Private rdb_1 As RadioButton
    Private rdb_2 As RadioButton
    Private rdb_3 As RadioButton
    Private rdb_4 As RadioButton
    Private rdb_5 As RadioButton
    Private rdb_6 As RadioButton
    Private lbl_velocitaRif As Label
    Private lbl_pressioneCinetica As Label
    Private lbl_pressioneFinale As Label
    Private Txt_esposTop As TextBox
    Private txt_coeffForma As TextBox
    Private txt_coeffDinamico As TextBox
    Private rdb_vento_Pritorno50 As RadioButton
    Private rdb_vento_Pritorno10 As RadioButton
    Private rdb_vento_Pritorno5 As RadioButton


    Public Const velocitàRiferimento As Double = 1.25


    ''' <summary>
    ''' Snow controls: exposure combo and its description, roof angle, the result labels, and the
    ''' optional custom altitude restored by caricaNeve.
    ''' </summary>
    Private cmb_Cesposizione As ComboBox
    Private lbl_Cesposizione As Label
    Private txt_ang As TextBox
    Private lbl_qsk As Label
    Private lbl_mu As Label
    Private lbl_qneve As Label
    Private lbl_zonaNeve As Label
    Private chk_altitudine As CheckBox
    Private txt_altitudine As TextBox
#End Region

#Region "variabili"

    ''' <summary>
    ''' Value whose square root, doubled, gives the period T1 in CalcolaParametriSisma_1; for
    ''' example 0.04 gives T1 = 0.4.
    ''' </summary>
    Public spost As Single
    ''' <summary>
    ''' Building height used by calcolaVento for the exposure coefficient. While it does not exceed
    ''' vento.zmin, zmin is used instead, so the default of zero still gives a finite logarithm.
    ''' </summary>
    Public Hedi As Single
    ''' <summary>
    ''' Behaviour factor read from txt_q. CalcolaParametriSisma_1 uses its reciprocal mu to scale
    ''' the design spectrum, and statoSisma reports incomplete input while it is not positive.
    ''' </summary>
    Public q As Single
    Private mu As Single
    ''' <summary>
    ''' Shared result holder for statoSisma, statoVento and statoNeve; each property resets it to
    ''' True before checking its own inputs.
    ''' </summary>
    Private statoS As Boolean
    Private statoV As Boolean
    Private statoN As Boolean
    ''' <summary>
    ''' Folder from which caricaArchiviComuni opens the two binary archives.
    ''' </summary>
    Private Dir_risorse As String

    ''' <summary>
    ''' Soil and topography enums decoded from the combo texts in azioni_suolo and CaricaSisma. Text
    ''' that matches no case leaves the previous value, which starts as the enum default A or T1.
    ''' </summary>
    Public TipoSuolo As suoli
    Public CategoriaTopografica As topografie
    ''' <summary>
    ''' Working record for the site: the corner nodes and their distances, the user's selections
    ''' and, in punto, every per-limit-state value. It is copied whole into the seismic output.
    ''' </summary>
    Public QuadReticolo As structQuadReticolo


    ''' <summary>
    ''' Multiplies the central angle in radians in DistanzaFra2PuntiTerrestri, so the corner
    ''' distances come out in kilometres.
    ''' </summary>
    Private Const raggioTerra As Double = 6372.795477598R

    ''' <summary>
    ''' Set by calcolaVento around its own call to vento_PeriodoRitorno, so that handler fills Tr
    ''' without calling calcolaVento back, which would otherwise recurse.
    ''' </summary>
    Private salta As Boolean

#End Region

#Region "costruttore"

    ''' <summary>
    ''' The Ctr array is a positional contract with the form. Each index is cast to a specific
    ''' control type on assignment, so a control at the wrong position raises an invalid cast here.
    ''' Indices 0 to 57 are all read, though not in order. Dir becomes both the archive folder and
    ''' the folder for the wind zone images.
    ''' </summary>
    Sub New(ByVal Ctr() As Control, ByVal Dir As String)
        Dir_risorse = Dir
        Dir_supporto = Dir
        cmb_tipoCostruzione = Ctr(0)
        lbl_descrizioneTipoCostruzione = Ctr(1)
        cmb_classeEdificio = Ctr(2)
        lbl_descrizioneclasseEdificio = Ctr(3)
        cmb_comune = Ctr(4)
        lbl_latitudine = Ctr(5)
        lbl_longitudine = Ctr(6)
        lbl_puntoReticolo1 = Ctr(7)
        lbl_puntoReticolo2 = Ctr(8)
        lbl_puntoReticolo3 = Ctr(9)
        lbl_puntoReticolo4 = Ctr(10)
        cmb_TipoSuolo = Ctr(11)
        cmb_catTopog = Ctr(12)
        txt_q = Ctr(13)
        lbl_distReticolo1 = Ctr(14)
        lbl_distReticolo2 = Ctr(15)
        lbl_distReticolo3 = Ctr(16)
        lbl_distReticolo4 = Ctr(17)
        ' ComboBox.SelectedIndex is -1 when nothing is selected, so these start negative and
        ' statoSisma, statoVento and statoNeve report incomplete input until the user chooses.
        QuadReticolo.IndexTipoSuolo = cmb_TipoSuolo.SelectedIndex
        QuadReticolo.IndexCatTopog = cmb_catTopog.SelectedIndex
        QuadReticolo.IndexTipoCostruzione = cmb_tipoCostruzione.SelectedIndex
        QuadReticolo.IndexClasseEdificio = cmb_classeEdificio.SelectedIndex
        lsv_parametriSisma = Ctr(18)
        lsv_parametriSisma1 = Ctr(19)
        lbl_VN = Ctr(20)
        lbl_CU = Ctr(21)
        lbl_VR = Ctr(22)
        txt_comune = Ctr(47)
        lsb_comune = Ctr(48)
        chk_coordinate = Ctr(49)
        txt_Longitudine = Ctr(50)
        txt_latitudine = Ctr(51)

        'VENTO
        lbl_Regione = Ctr(23)
        lbl_Provincia = Ctr(24)
        lbl_Altitudine = Ctr(25)
        cmb_Rugosità = Ctr(26)
        vento.index_rugosità = cmb_Rugosità.SelectedIndex
        lbl_rugosità = Ctr(27)
        Pbx_categoria = Ctr(28)
        rdb_1 = Ctr(29)
        rdb_2 = Ctr(30)
        rdb_3 = Ctr(31)
        rdb_4 = Ctr(32)
        rdb_5 = Ctr(33)
        rdb_6 = Ctr(34)
        lbl_velocitaRif = Ctr(35)
        lbl_pressioneCinetica = Ctr(36)
        lbl_pressioneFinale = Ctr(37)
        Txt_esposTop = Ctr(38)
        txt_coeffForma = Ctr(39)
        txt_coeffDinamico = Ctr(40)

        'NEVE
        cmb_Cesposizione = Ctr(41)
        Neve.indexEsposizione = cmb_Cesposizione.SelectedIndex
        lbl_Cesposizione = Ctr(42)
        txt_ang = Ctr(43)
        lbl_qsk = Ctr(44)
        lbl_mu = Ctr(45)
        lbl_qneve = Ctr(46)
        lbl_zonaNeve = Ctr(57)
        chk_altitudine = Ctr(52)
        txt_altitudine = Ctr(53)

        rdb_vento_Pritorno50 = Ctr(54)
        rdb_vento_Pritorno10 = Ctr(55)
        rdb_vento_Pritorno5 = Ctr(56)

        ' Loaded last so the grid and municipality arrays exist before any handler can search
        ' them. A missing or unreadable file makes the constructor throw.
        caricaArchiviComuni()
    End Sub

    ''' <summary>
    ''' Maintenance entry point with no controls wired; each value runs one archive-building step.
    ''' Steps 1 and 2 write the intermediate files that step 3 reads back, so 1 and 2 must run
    ''' before 3. Step 0 builds the final archive directly from the older spreadsheets. Values other
    ''' than 0 to 3 do nothing.
    ''' </summary>
    Sub New(ByVal no As Short)
        Select Case no
            Case 0
                CaricaComuniDaExcelEsalvaInBinario()
            Case 1
                CaricaComuniDaExcelEsalvaInBinario2018()
            Case 2
                caricaArchivio2()
            Case 3
                CompletaArchivio1con2()
        End Select
    End Sub

#End Region

#Region "azioni interfaccia"

    ''' <summary>
    ''' Shows the nominal life, the use coefficient and the reference period stored in QuadReticolo.
    ''' Call it after CalcolaParametriSisma so the reference period shown is the one just computed.
    ''' </summary>
    Public Sub compila_Vita()
        lbl_VN.Text = QuadReticolo.VitaNominale.ToString
        lbl_CU.Text = QuadReticolo.coefficenteDuso.ToString
        lbl_VR.Text = QuadReticolo.PeriodoRiferimento.ToString
    End Sub

    ''' <summary>
    ''' Converts the building's reference period into the return periods of the four limit states.
    ''' When a site has been located, it also interpolates ag, Fo and Tc* for each of them from the
    ''' four surrounding grid nodes and fills the first results table. Inputs are
    ''' QuadReticolo.VitaNominale, coefficenteDuso and the corner nodes; outputs go into
    ''' QuadReticolo.punto.
    ''' </summary>
    Public Sub CalcolaParametriSisma()
        With Me.QuadReticolo
            ' The reference period is never below 35. With VitaNominale 10 and coefficient 0.7 the
            ' product is 7, so 35 is used; an unset type or class gives 0 and also falls back to
            ' 35.
            .PeriodoRiferimento = Math.Max(35, .VitaNominale * .coefficenteDuso)

            ' Return period = -VR / ln(1 - PVR), rounded by adding one half (1 / 2 is floating
            ' division in VB) and truncating with Int, then clamped to 30..2475, the span of the
            ' grid. With VR = 50: SLO gives 50 / 1.661 = 30.1 -> 30, SLD 50 / 0.994 = 50.3 -> 50,
            ' SLV 50 / 0.1054 = 474.6 -> 475, and SLC 50 / 0.0513 = 974.8 -> 975.
            .punto.TrSLO = Math.Max(30, Int((-.PeriodoRiferimento) / Math.Log(1 - 0.81F) + 1 / 2))
            .punto.TrSLO = Math.Min(.punto.TrSLO, 2475)
            .punto.TrSLD = Math.Max(30, Int((-.PeriodoRiferimento) / Math.Log(1 - 0.63F) + 1 / 2))
            .punto.TrSLD = Math.Min(.punto.TrSLD, 2475)
            .punto.TrSLV = Math.Max(30, Int((-.PeriodoRiferimento) / Math.Log(1 - 0.1F) + 1 / 2))
            .punto.TrSLV = Math.Min(.punto.TrSLV, 2475)
            .punto.TrSLC = Math.Max(30, Int((-.PeriodoRiferimento) / Math.Log(1 - 0.05F) + 1 / 2))
            .punto.TrSLC = Math.Min(.punto.TrSLC, 2475)

        End With

        ' DistTot and the cp terms are reused for all 27 blends below. The a_serie* variables hold
        ' the two bracketing return periods and their values for whichever limit state is being
        ' interpolated.
        Dim DistTot As Single
        Dim cp1, cp2, cp3, cp4 As Single
        Dim a_serieag30, a_serieag50, a_serieFo30, a_serieFo50, a_serieTc30, a_serieTc50 As Single
        Dim a_serieTr30, a_serieTr50 As Short
        ' Without a located site the corner nodes are still default records, so the interpolation
        ' and the table are skipped and only the return periods above are refreshed.
        If flagComune Then

            With Me.QuadReticolo
                ' Every grid parameter below is blended from the four corner nodes by the same
                ' rule: each node's value divided by its p*_dist, summed and divided by DistTot, the
                ' sum of the inverse distances, so the nearest node weighs most. All 27 blends
                ' therefore share one set of weights.
                DistTot = 1 / .p1_dist + 1 / .p2_dist + 1 / .p3_dist + 1 / .p4_dist

                cp1 = .p1.ag30 / .p1_dist : cp2 = .p2.ag30 / .p2_dist : cp3 = .p3.ag30 / .p3_dist : cp4 = .p4.ag30 / .p4_dist
                Dim ag30 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Fo30 / .p1_dist : cp2 = .p2.Fo30 / .p2_dist : cp3 = .p3.Fo30 / .p3_dist : cp4 = .p4.Fo30 / .p4_dist
                Dim Fo30 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Tc30 / .p1_dist : cp2 = .p2.Tc30 / .p2_dist : cp3 = .p3.Tc30 / .p3_dist : cp4 = .p4.Tc30 / .p4_dist
                Dim Tc30 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.ag50 / .p1_dist : cp2 = .p2.ag50 / .p2_dist : cp3 = .p3.ag50 / .p3_dist : cp4 = .p4.ag50 / .p4_dist
                Dim ag50 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Fo50 / .p1_dist : cp2 = .p2.Fo50 / .p2_dist : cp3 = .p3.Fo50 / .p3_dist : cp4 = .p4.Fo50 / .p4_dist
                Dim Fo50 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Tc50 / .p1_dist : cp2 = .p2.Tc50 / .p2_dist : cp3 = .p3.Tc50 / .p3_dist : cp4 = .p4.Tc50 / .p4_dist
                Dim Tc50 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.ag72 / .p1_dist : cp2 = .p2.ag72 / .p2_dist : cp3 = .p3.ag72 / .p3_dist : cp4 = .p4.ag72 / .p4_dist
                Dim ag72 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Fo72 / .p1_dist : cp2 = .p2.Fo72 / .p2_dist : cp3 = .p3.Fo72 / .p3_dist : cp4 = .p4.Fo72 / .p4_dist
                Dim Fo72 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Tc72 / .p1_dist : cp2 = .p2.Tc72 / .p2_dist : cp3 = .p3.Tc72 / .p3_dist : cp4 = .p4.Tc72 / .p4_dist
                Dim Tc72 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.ag101 / .p1_dist : cp2 = .p2.ag101 / .p2_dist : cp3 = .p3.ag101 / .p3_dist : cp4 = .p4.ag101 / .p4_dist
                Dim ag101 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Fo101 / .p1_dist : cp2 = .p2.Fo101 / .p2_dist : cp3 = .p3.Fo101 / .p3_dist : cp4 = .p4.Fo101 / .p4_dist
                Dim Fo101 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Tc101 / .p1_dist : cp2 = .p2.Tc101 / .p2_dist : cp3 = .p3.Tc101 / .p3_dist : cp4 = .p4.Tc101 / .p4_dist
                Dim Tc101 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.ag140 / .p1_dist : cp2 = .p2.ag140 / .p2_dist : cp3 = .p3.ag140 / .p3_dist : cp4 = .p4.ag140 / .p4_dist
                Dim ag140 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Fo140 / .p1_dist : cp2 = .p2.Fo140 / .p2_dist : cp3 = .p3.Fo140 / .p3_dist : cp4 = .p4.Fo140 / .p4_dist
                Dim Fo140 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Tc140 / .p1_dist : cp2 = .p2.Tc140 / .p2_dist : cp3 = .p3.Tc140 / .p3_dist : cp4 = .p4.Tc140 / .p4_dist
                Dim Tc140 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.ag201 / .p1_dist : cp2 = .p2.ag201 / .p2_dist : cp3 = .p3.ag201 / .p3_dist : cp4 = .p4.ag201 / .p4_dist
                Dim ag201 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Fo201 / .p1_dist : cp2 = .p2.Fo201 / .p2_dist : cp3 = .p3.Fo201 / .p3_dist : cp4 = .p4.Fo201 / .p4_dist
                Dim Fo201 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Tc201 / .p1_dist : cp2 = .p2.Tc201 / .p2_dist : cp3 = .p3.Tc201 / .p3_dist : cp4 = .p4.Tc201 / .p4_dist
                Dim Tc201 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.ag475 / .p1_dist : cp2 = .p2.ag475 / .p2_dist : cp3 = .p3.ag475 / .p3_dist : cp4 = .p4.ag475 / .p4_dist
                Dim ag475 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Fo475 / .p1_dist : cp2 = .p2.Fo475 / .p2_dist : cp3 = .p3.Fo475 / .p3_dist : cp4 = .p4.Fo475 / .p4_dist
                Dim Fo475 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Tc475 / .p1_dist : cp2 = .p2.Tc475 / .p2_dist : cp3 = .p3.Tc475 / .p3_dist : cp4 = .p4.Tc475 / .p4_dist
                Dim Tc475 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.ag975 / .p1_dist : cp2 = .p2.ag975 / .p2_dist : cp3 = .p3.ag975 / .p3_dist : cp4 = .p4.ag975 / .p4_dist
                Dim ag975 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Fo975 / .p1_dist : cp2 = .p2.Fo975 / .p2_dist : cp3 = .p3.Fo975 / .p3_dist : cp4 = .p4.Fo975 / .p4_dist
                Dim Fo975 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Tc975 / .p1_dist : cp2 = .p2.Tc975 / .p2_dist : cp3 = .p3.Tc975 / .p3_dist : cp4 = .p4.Tc975 / .p4_dist
                Dim Tc975 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.ag2475 / .p1_dist : cp2 = .p2.ag2475 / .p2_dist : cp3 = .p3.ag2475 / .p3_dist : cp4 = .p4.ag2475 / .p4_dist
                Dim ag2475 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Fo2475 / .p1_dist : cp2 = .p2.Fo2475 / .p2_dist : cp3 = .p3.Fo2475 / .p3_dist : cp4 = .p4.Fo2475 / .p4_dist
                Dim Fo2475 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                cp1 = .p1.Tc2475 / .p1_dist : cp2 = .p2.Tc2475 / .p2_dist : cp3 = .p3.Tc2475 / .p3_dist : cp4 = .p4.Tc2475 / .p4_dist
                Dim Tc2475 As Single = (cp1 + cp2 + cp3 + cp4) / DistTot

                ' Picks the grid return periods that bracket TrSLO. Case ranges share their
                ' endpoints and VB takes the first matching case, so a return period equal to a
                ' grid value such as 50 falls in the lower segment 30 To 50; the linear formula
                ' then returns exactly the ag50, Fo50 and Tc50 blends. The clamp above keeps the
                ' value within 30..2475, so one case always matches.
                Select Case .punto.TrSLO
                    Case 30 To 50
                        a_serieTr30 = 30 : a_serieTr50 = 50
                        a_serieag30 = ag30 : a_serieag50 = ag50
                        a_serieFo30 = Fo30 : a_serieFo50 = Fo50
                        a_serieTc30 = Tc30 : a_serieTc50 = Tc50
                    Case 50 To 72
                        a_serieTr30 = 50 : a_serieTr50 = 72
                        a_serieag30 = ag50 : a_serieag50 = ag72
                        a_serieFo30 = Fo50 : a_serieFo50 = Fo72
                        a_serieTc30 = Tc50 : a_serieTc50 = Tc72
                    Case 72 To 101
                        a_serieTr30 = 72 : a_serieTr50 = 101
                        a_serieag30 = ag72 : a_serieag50 = ag101
                        a_serieFo30 = Fo72 : a_serieFo50 = Fo101
                        a_serieTc30 = Tc72 : a_serieTc50 = Tc101
                    Case 101 To 140
                        a_serieTr30 = 101 : a_serieTr50 = 140
                        a_serieag30 = ag101 : a_serieag50 = ag140
                        a_serieFo30 = Fo101 : a_serieFo50 = Fo140
                        a_serieTc30 = Tc101 : a_serieTc50 = Tc140
                    Case 140 To 201
                        a_serieTr30 = 140 : a_serieTr50 = 201
                        a_serieag30 = ag140 : a_serieag50 = ag201
                        a_serieFo30 = Fo140 : a_serieFo50 = Fo201
                        a_serieTc30 = Tc140 : a_serieTc50 = Tc201
                    Case 201 To 475
                        a_serieTr30 = 201 : a_serieTr50 = 475
                        a_serieag30 = ag201 : a_serieag50 = ag475
                        a_serieFo30 = Fo201 : a_serieFo50 = Fo475
                        a_serieTc30 = Tc201 : a_serieTc50 = Tc475
                    Case 475 To 975
                        a_serieTr30 = 475 : a_serieTr50 = 975
                        a_serieag30 = ag475 : a_serieag50 = ag975
                        a_serieFo30 = Fo475 : a_serieFo50 = Fo975
                        a_serieTc30 = Tc475 : a_serieTc50 = Tc975
                    Case 975 To 2475
                        a_serieTr30 = 975 : a_serieTr50 = 2475
                        a_serieag30 = ag975 : a_serieag50 = ag2475
                        a_serieFo30 = Fo975 : a_serieFo50 = Fo2475
                        a_serieTc30 = Tc975 : a_serieTc50 = Tc2475
                End Select

                ' Linear interpolation in return period between the bracketing values. For TrSLO =
                ' 40 with ag30 = 0.5 and ag50 = 0.7: 0.5 + (0.2 / 20) * 10 = 0.6. Only ag is then
                ' divided by 10, giving 0.060; Fo and Tc* keep their grid scale. All three are
                ' rounded to three decimals.
                .punto.ag_SLO = CSng(Math.Round((a_serieag30 + (a_serieag50 - a_serieag30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLO - a_serieTr30)) / 10, 3)) 'g
                .punto.Fo_SLO = CSng(Math.Round((a_serieFo30 + (a_serieFo50 - a_serieFo30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLO - a_serieTr30)), 3))
                .punto.Tcò_SLO = CSng(Math.Round((a_serieTc30 + (a_serieTc50 - a_serieTc30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLO - a_serieTr30)), 3))

                ' Same bracketing for the damage limit state. The a_serie* variables are
                ' overwritten, so each limit state must finish its three formulas before the next
                ' Select Case runs.
                Select Case .punto.TrSLD
                    Case 30 To 50
                        a_serieTr30 = 30 : a_serieTr50 = 50
                        a_serieag30 = ag30 : a_serieag50 = ag50
                        a_serieFo30 = Fo30 : a_serieFo50 = Fo50
                        a_serieTc30 = Tc30 : a_serieTc50 = Tc50
                    Case 50 To 72
                        a_serieTr30 = 50 : a_serieTr50 = 72
                        a_serieag30 = ag50 : a_serieag50 = ag72
                        a_serieFo30 = Fo50 : a_serieFo50 = Fo72
                        a_serieTc30 = Tc50 : a_serieTc50 = Tc72
                    Case 72 To 101
                        a_serieTr30 = 72 : a_serieTr50 = 101
                        a_serieag30 = ag72 : a_serieag50 = ag101
                        a_serieFo30 = Fo72 : a_serieFo50 = Fo101
                        a_serieTc30 = Tc72 : a_serieTc50 = Tc101
                    Case 101 To 140
                        a_serieTr30 = 101 : a_serieTr50 = 140
                        a_serieag30 = ag101 : a_serieag50 = ag140
                        a_serieFo30 = Fo101 : a_serieFo50 = Fo140
                        a_serieTc30 = Tc101 : a_serieTc50 = Tc140
                    Case 140 To 201
                        a_serieTr30 = 140 : a_serieTr50 = 201
                        a_serieag30 = ag140 : a_serieag50 = ag201
                        a_serieFo30 = Fo140 : a_serieFo50 = Fo201
                        a_serieTc30 = Tc140 : a_serieTc50 = Tc201
                    Case 201 To 475
                        a_serieTr30 = 201 : a_serieTr50 = 475
                        a_serieag30 = ag201 : a_serieag50 = ag475
                        a_serieFo30 = Fo201 : a_serieFo50 = Fo475
                        a_serieTc30 = Tc201 : a_serieTc50 = Tc475
                    Case 475 To 975
                        a_serieTr30 = 475 : a_serieTr50 = 975
                        a_serieag30 = ag475 : a_serieag50 = ag975
                        a_serieFo30 = Fo475 : a_serieFo50 = Fo975
                        a_serieTc30 = Tc475 : a_serieTc50 = Tc975
                    Case 975 To 2475
                        a_serieTr30 = 975 : a_serieTr50 = 2475
                        a_serieag30 = ag975 : a_serieag50 = ag2475
                        a_serieFo30 = Fo975 : a_serieFo50 = Fo2475
                        a_serieTc30 = Tc975 : a_serieTc50 = Tc2475
                End Select

                .punto.ag_SLD = CSng(Math.Round((a_serieag30 + (a_serieag50 - a_serieag30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLD - a_serieTr30)) / 10, 3)) 'g
                .punto.Fo_SLD = CSng(Math.Round((a_serieFo30 + (a_serieFo50 - a_serieFo30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLD - a_serieTr30)), 3))
                .punto.Tcò_SLD = CSng(Math.Round((a_serieTc30 + (a_serieTc50 - a_serieTc30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLD - a_serieTr30)), 3))

                ' Same bracketing for SLV; with VR = 50 its return period of 475 lands on the
                ' upper end of the 201 To 475 segment.
                Select Case .punto.TrSLV
                    Case 30 To 50
                        a_serieTr30 = 30 : a_serieTr50 = 50
                        a_serieag30 = ag30 : a_serieag50 = ag50
                        a_serieFo30 = Fo30 : a_serieFo50 = Fo50
                        a_serieTc30 = Tc30 : a_serieTc50 = Tc50
                    Case 50 To 72
                        a_serieTr30 = 50 : a_serieTr50 = 72
                        a_serieag30 = ag50 : a_serieag50 = ag72
                        a_serieFo30 = Fo50 : a_serieFo50 = Fo72
                        a_serieTc30 = Tc50 : a_serieTc50 = Tc72
                    Case 72 To 101
                        a_serieTr30 = 72 : a_serieTr50 = 101
                        a_serieag30 = ag72 : a_serieag50 = ag101
                        a_serieFo30 = Fo72 : a_serieFo50 = Fo101
                        a_serieTc30 = Tc72 : a_serieTc50 = Tc101
                    Case 101 To 140
                        a_serieTr30 = 101 : a_serieTr50 = 140
                        a_serieag30 = ag101 : a_serieag50 = ag140
                        a_serieFo30 = Fo101 : a_serieFo50 = Fo140
                        a_serieTc30 = Tc101 : a_serieTc50 = Tc140
                    Case 140 To 201
                        a_serieTr30 = 140 : a_serieTr50 = 201
                        a_serieag30 = ag140 : a_serieag50 = ag201
                        a_serieFo30 = Fo140 : a_serieFo50 = Fo201
                        a_serieTc30 = Tc140 : a_serieTc50 = Tc201
                    Case 201 To 475
                        a_serieTr30 = 201 : a_serieTr50 = 475
                        a_serieag30 = ag201 : a_serieag50 = ag475
                        a_serieFo30 = Fo201 : a_serieFo50 = Fo475
                        a_serieTc30 = Tc201 : a_serieTc50 = Tc475
                    Case 475 To 975
                        a_serieTr30 = 475 : a_serieTr50 = 975
                        a_serieag30 = ag475 : a_serieag50 = ag975
                        a_serieFo30 = Fo475 : a_serieFo50 = Fo975
                        a_serieTc30 = Tc475 : a_serieTc50 = Tc975
                    Case 975 To 2475
                        a_serieTr30 = 975 : a_serieTr50 = 2475
                        a_serieag30 = ag975 : a_serieag50 = ag2475
                        a_serieFo30 = Fo975 : a_serieFo50 = Fo2475
                        a_serieTc30 = Tc975 : a_serieTc50 = Tc2475
                End Select

                .punto.ag_SLV = CSng(Math.Round((a_serieag30 + (a_serieag50 - a_serieag30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLV - a_serieTr30)) / 10, 3)) 'g
                .punto.Fo_SLV = CSng(Math.Round((a_serieFo30 + (a_serieFo50 - a_serieFo30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLV - a_serieTr30)), 3))
                .punto.Tcò_SLV = CSng(Math.Round((a_serieTc30 + (a_serieTc50 - a_serieTc30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLV - a_serieTr30)), 3))

                ' Same bracketing for SLC, the state with the longest return period.
                Select Case .punto.TrSLC
                    Case 30 To 50
                        a_serieTr30 = 30 : a_serieTr50 = 50
                        a_serieag30 = ag30 : a_serieag50 = ag50
                        a_serieFo30 = Fo30 : a_serieFo50 = Fo50
                        a_serieTc30 = Tc30 : a_serieTc50 = Tc50
                    Case 50 To 72
                        a_serieTr30 = 50 : a_serieTr50 = 72
                        a_serieag30 = ag50 : a_serieag50 = ag72
                        a_serieFo30 = Fo50 : a_serieFo50 = Fo72
                        a_serieTc30 = Tc50 : a_serieTc50 = Tc72
                    Case 72 To 101
                        a_serieTr30 = 72 : a_serieTr50 = 101
                        a_serieag30 = ag72 : a_serieag50 = ag101
                        a_serieFo30 = Fo72 : a_serieFo50 = Fo101
                        a_serieTc30 = Tc72 : a_serieTc50 = Tc101
                    Case 101 To 140
                        a_serieTr30 = 101 : a_serieTr50 = 140
                        a_serieag30 = ag101 : a_serieag50 = ag140
                        a_serieFo30 = Fo101 : a_serieFo50 = Fo140
                        a_serieTc30 = Tc101 : a_serieTc50 = Tc140
                    Case 140 To 201
                        a_serieTr30 = 140 : a_serieTr50 = 201
                        a_serieag30 = ag140 : a_serieag50 = ag201
                        a_serieFo30 = Fo140 : a_serieFo50 = Fo201
                        a_serieTc30 = Tc140 : a_serieTc50 = Tc201
                    Case 201 To 475
                        a_serieTr30 = 201 : a_serieTr50 = 475
                        a_serieag30 = ag201 : a_serieag50 = ag475
                        a_serieFo30 = Fo201 : a_serieFo50 = Fo475
                        a_serieTc30 = Tc201 : a_serieTc50 = Tc475
                    Case 475 To 975
                        a_serieTr30 = 475 : a_serieTr50 = 975
                        a_serieag30 = ag475 : a_serieag50 = ag975
                        a_serieFo30 = Fo475 : a_serieFo50 = Fo975
                        a_serieTc30 = Tc475 : a_serieTc50 = Tc975
                    Case 975 To 2475
                        a_serieTr30 = 975 : a_serieTr50 = 2475
                        a_serieag30 = ag975 : a_serieag50 = ag2475
                        a_serieFo30 = Fo975 : a_serieFo50 = Fo2475
                        a_serieTc30 = Tc975 : a_serieTc50 = Tc2475
                End Select

                .punto.ag_SLC = CSng(Math.Round((a_serieag30 + (a_serieag50 - a_serieag30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLC - a_serieTr30)) / 10, 3)) 'g
                .punto.Fo_SLC = CSng(Math.Round((a_serieFo30 + (a_serieFo50 - a_serieFo30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLC - a_serieTr30)), 3))
                .punto.Tcò_SLC = CSng(Math.Round((a_serieTc30 + (a_serieTc50 - a_serieTc30) / (a_serieTr50 - a_serieTr30) * (.punto.TrSLC - a_serieTr30)), 3))
                ' The first table is refreshed only here, after all four limit states have been
                ' interpolated.
                compilaTabella()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds the response spectrum values at period T1 for the four limit states from the
    ''' interpolated parameters and the soil and topography factors prepared by azioni_suolo and
    ''' AzioniTopografia. It then fills the second table and refreshes the output record. It does
    ''' nothing until the SLO amplification cc and the topography factor st have been set, which
    ''' only those methods do.
    ''' </summary>
    Public Sub CalcolaParametriSisma_1()


        ' st_SLO is a Single used as a Boolean here, so any nonzero value passes. When both are at
        ' their zero defaults, the soil and topography steps have not run yet.
        If (QuadReticolo.punto.cc_SLO > 0) And (QuadReticolo.punto.st_SLO) Then

            ' Corner periods for each limit state: Tc = cc * Tc*, Tb = Tc / 3 and Td = 4 * ag +
            ' 1.6. For example cc = 1.5 and Tc* = 0.3 give Tc = 0.45 and Tb = 0.15; ag = 0.06
            ' gives Td = 1.84.
            QuadReticolo.punto.Tc_SLO = QuadReticolo.punto.cc_SLO * QuadReticolo.punto.Tcò_SLO
            QuadReticolo.punto.Tc_SLD = QuadReticolo.punto.cc_SLD * QuadReticolo.punto.Tcò_SLD
            QuadReticolo.punto.Tc_SLV = QuadReticolo.punto.cc_SLV * QuadReticolo.punto.Tcò_SLV
            QuadReticolo.punto.Tc_SLC = QuadReticolo.punto.cc_SLC * QuadReticolo.punto.Tcò_SLC

            QuadReticolo.punto.Tb_SLO = QuadReticolo.punto.Tc_SLO / 3
            QuadReticolo.punto.Tb_SLD = QuadReticolo.punto.Tc_SLD / 3
            QuadReticolo.punto.Tb_SLV = QuadReticolo.punto.Tc_SLV / 3
            QuadReticolo.punto.Tb_SLC = QuadReticolo.punto.Tc_SLC / 3

            QuadReticolo.punto.Td_SLO = 4 * QuadReticolo.punto.ag_SLO + 1.6
            QuadReticolo.punto.Td_SLD = 4 * QuadReticolo.punto.ag_SLD + 1.6
            QuadReticolo.punto.Td_SLV = 4 * QuadReticolo.punto.ag_SLV + 1.6
            QuadReticolo.punto.Td_SLC = 4 * QuadReticolo.punto.ag_SLC + 1.6

            ' Total amplification S is the soil factor times the topography factor; for example
            ' 1.2 * 1.2 = 1.44 for soil B at its upper limit on a T2 site.
            QuadReticolo.punto.S_SLO = QuadReticolo.punto.ss_SLO * QuadReticolo.punto.st_SLO
            QuadReticolo.punto.S_SLD = QuadReticolo.punto.ss_SLD * QuadReticolo.punto.st_SLD
            QuadReticolo.punto.S_SLV = QuadReticolo.punto.ss_SLV * QuadReticolo.punto.st_SLV
            QuadReticolo.punto.S_SLC = QuadReticolo.punto.ss_SLC * QuadReticolo.punto.st_SLC

            QuadReticolo.punto.T1 = 2 * (Math.Sqrt(spost))

            Dim t1 As Single = QuadReticolo.punto.T1
            ' mu scales the spectrum by 1 / q for the design value. ni, fixed at 1, produces the
            ' matching q = 1 value stored in the *_q1 fields; each branch below computes both with
            ' the same formula.
            mu = 1 / q
            Dim ni As Single = 1
            Dim b, c, d, e, Se, Se_q1 As Single
            Dim ag, Fo As Single
            ' One pass per limit state. The first Select Case loads that state's parameters into
            ' b, c, d, e, ag and Fo, and the last writes the two results back to the matching
            ' fields.
            For stato As Integer = 1 To 4
                Select Case stato
                    Case 1
                        b = QuadReticolo.punto.Tb_SLO
                        c = QuadReticolo.punto.Tc_SLO
                        d = QuadReticolo.punto.Td_SLO
                        e = QuadReticolo.punto.S_SLO
                        ag = QuadReticolo.punto.ag_SLO
                        Fo = QuadReticolo.punto.Fo_SLO
                    Case 2
                        b = QuadReticolo.punto.Tb_SLD
                        c = QuadReticolo.punto.Tc_SLD
                        d = QuadReticolo.punto.Td_SLD
                        e = QuadReticolo.punto.S_SLD
                        ag = QuadReticolo.punto.ag_SLD
                        Fo = QuadReticolo.punto.Fo_SLD
                    Case 3
                        b = QuadReticolo.punto.Tb_SLV
                        c = QuadReticolo.punto.Tc_SLV
                        d = QuadReticolo.punto.Td_SLV
                        e = QuadReticolo.punto.S_SLV
                        ag = QuadReticolo.punto.ag_SLV
                        Fo = QuadReticolo.punto.Fo_SLV
                    Case 4
                        b = QuadReticolo.punto.Tb_SLC
                        c = QuadReticolo.punto.Tc_SLC
                        d = QuadReticolo.punto.Td_SLC
                        e = QuadReticolo.punto.S_SLC
                        ag = QuadReticolo.punto.ag_SLC
                        Fo = QuadReticolo.punto.Fo_SLC
                End Select
                ' The branch depends on where T1 falls among Tb, Tc and Td; shared endpoints go to
                ' the earlier branch, which gives the same value there. With ni = 1 and T1 = 0 the
                ' first branch gives ag * S. On the plateau Se_q1 = ag * S * Fo, e.g. 0.06 * 1.2 *
                ' 2.5 = 0.18. Beyond Tc it falls as Tc / T1, and beyond Td as Tc * Td / T1^2.
                Select Case t1
                    Case 0 To b
                        Se = ag * e * mu * Fo * (t1 / b + 1 / (mu * Fo) * (1 - t1 / b))
                        Se_q1 = ag * e * ni * Fo * (t1 / b + 1 / (ni * Fo) * (1 - t1 / b))
                    Case b To c
                        Se = ag * e * mu * Fo
                        Se_q1 = ag * e * ni * Fo
                    Case c To d
                        Se = ag * e * mu * Fo * (c / (t1))
                        Se_q1 = ag * e * ni * Fo * (c / (t1))
                    Case Is >= d
                        Se = ag * e * mu * Fo * (c * d / (t1 ^ 2))
                        Se_q1 = ag * e * ni * Fo * (c * d / (t1 ^ 2))
                    Case Else
                        Se = 0
                End Select
                Select Case stato
                    Case 1
                        QuadReticolo.punto.Se_SLO = Se
                        QuadReticolo.punto.Se_SLO_q1 = Se_q1
                    Case 2
                        QuadReticolo.punto.Se_SLD = Se
                        QuadReticolo.punto.Se_SLD_q1 = Se_q1
                    Case 3
                        QuadReticolo.punto.Se_SLV = Se
                        QuadReticolo.punto.Se_SLV_q1 = Se_q1
                    Case 4
                        QuadReticolo.punto.Se_SLC = Se
                        QuadReticolo.punto.Se_SLC_q1 = Se_q1
                End Select
            Next
            compilaTabellaFin()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the second list view from scratch. Clear removes both items and columns, so the
    ''' eight columns are re-added before one row is written per limit state in the order SLO, SLD,
    ''' SLV, SLC, each number formatted to three decimals.
    ''' </summary>
    Public Sub compilaTabellaFin()
        Dim A As String()
        ReDim A(7)
        With lsv_parametriSisma1
            .Clear()
            .View = View.Details
            .GridLines = True
            .Columns.Add("T1", 50, HorizontalAlignment.Left)
            .Columns.Add("Tb", 50, HorizontalAlignment.Left)
            .Columns.Add("Tc", 50, HorizontalAlignment.Left)
            .Columns.Add("Td", 50, HorizontalAlignment.Left)
            .Columns.Add("S", 50, HorizontalAlignment.Left)
            .Columns.Add("St", 50, HorizontalAlignment.Left)
            .Columns.Add("Se", 50, HorizontalAlignment.Left)
            .Columns.Add("Se(q=1)", 50, HorizontalAlignment.Left)
        End With
        With Me.QuadReticolo
            A(0) = Format(.punto.T1, "0.000") : A(1) = Format(.punto.Tb_SLO, "0.000") : A(2) = Format(.punto.Tc_SLO, "0.000")
            A(3) = Format(.punto.Td_SLO, "0.000") : A(4) = Format(.punto.S_SLO, "0.000") : A(5) = Format(.punto.st_SLO, "0.000")
            A(6) = Format(.punto.Se_SLO, "0.000") : A(7) = Format(.punto.Se_SLO_q1, "0.000")
            scrive_item_multi(lsv_parametriSisma1, A, False)
            A(0) = Format(.punto.T1, "0.000") : A(1) = Format(.punto.Tb_SLD, "0.000") : A(2) = Format(.punto.Tc_SLD, "0.000")
            A(3) = Format(.punto.Td_SLD, "0.000") : A(4) = Format(.punto.S_SLD, "0.000") : A(5) = Format(.punto.st_SLD, "0.000")
            A(6) = Format(.punto.Se_SLD, "0.000") : A(7) = Format(.punto.Se_SLD_q1, "0.000")

            scrive_item_multi(lsv_parametriSisma1, A, False)

            A(0) = Format(.punto.T1, "0.000") : A(1) = Format(.punto.Tb_SLV, "0.000") : A(2) = Format(.punto.Tc_SLV, "0.000")
            A(3) = Format(.punto.Td_SLV, "0.000") : A(4) = Format(.punto.S_SLV, "0.000") : A(5) = Format(.punto.st_SLV, "0.000")
            A(6) = Format(.punto.Se_SLV, "0.000") : A(7) = Format(.punto.Se_SLV_q1, "0.000")
            scrive_item_multi(lsv_parametriSisma1, A, False)

            A(0) = Format(.punto.T1, "0.000") : A(1) = Format(.punto.Tb_SLC, "0.000") : A(2) = Format(.punto.Tc_SLC, "0.000")
            A(3) = Format(.punto.Td_SLC, "0.000") : A(4) = Format(.punto.S_SLC, "0.000") : A(5) = Format(.punto.st_SLC, "0.000")
            A(6) = Format(.punto.Se_SLC, "0.000") : A(7) = Format(.punto.Se_SLC_q1, "0.000")
            scrive_item_multi(lsv_parametriSisma1, A, False)

        End With
        ' Called last so the output record picks up the spectrum values just computed.
        caricaVariabiliOut()
    End Sub

    ''' <summary>
    ''' Rebuilds the first list view with one row per limit state. The first column shows the
    ''' exceedance probability in percent, matching the 0.81, 0.63, 0.1 and 0.05 used for the return
    ''' periods and the Pvn constants in structPericolositàPunto.
    ''' </summary>
    Public Sub compilaTabella()
        Dim A As String()
        ReDim A(4)

        With lsv_parametriSisma
            .Clear()
            .View = View.Details
            .GridLines = True
            .Columns.Add("Pver", 50, HorizontalAlignment.Left)
            .Columns.Add("Tr", 50, HorizontalAlignment.Left)
            .Columns.Add("ag/g", 50, HorizontalAlignment.Left)
            .Columns.Add("Fo", 50, HorizontalAlignment.Left)
            .Columns.Add("T*c", 50, HorizontalAlignment.Left)

        End With

        With Me.QuadReticolo
            ' Assigning numbers to the String array converts them to text in the current culture;
            ' only ag, Fo and Tc* get the fixed three-decimal format.
            A(0) = structPericolositàPunto.PvnSLO : A(1) = .punto.TrSLO : A(2) = Format(.punto.ag_SLO, "0.000")
            A(3) = Format(.punto.Fo_SLO, "0.000") : A(4) = Format(.punto.Tcò_SLO, "0.000")
            scrive_item_multi(lsv_parametriSisma, A, False)

            A(0) = structPericolositàPunto.PvnSLD : A(1) = .punto.TrSLD : A(2) = Format(.punto.ag_SLD, "0.000")
            A(3) = Format(.punto.Fo_SLD, "0.000") : A(4) = Format(.punto.Tcò_SLD, "0.000")
            scrive_item_multi(lsv_parametriSisma, A, False)

            A(0) = structPericolositàPunto.PvnSLV : A(1) = .punto.TrSLV : A(2) = Format(.punto.ag_SLV, "0.000")
            A(3) = Format(.punto.Fo_SLV, "0.000") : A(4) = Format(.punto.Tcò_SLV, "0.000")
            scrive_item_multi(lsv_parametriSisma, A, False)

            A(0) = structPericolositàPunto.PvnSLC : A(1) = .punto.TrSLC : A(2) = Format(.punto.ag_SLC, "0.000")
            A(3) = Format(.punto.Fo_SLC, "0.000") : A(4) = Format(.punto.Tcò_SLC, "0.000")
            scrive_item_multi(lsv_parametriSisma, A, False)
        End With

    End Sub

    ''' <summary>
    ''' Adds one row: the first string becomes the item text and each following string a subitem, so
    ''' the array length should equal the number of columns. rosso colours the whole row red,
    ''' otherwise it is black.
    ''' </summary>
    Public Sub scrive_item_multi(ByVal lsv As ListView, ByVal s_f As String(), ByVal rosso As Boolean)
        Dim nCol As Short = s_f.Length - 1
        Dim i As Short
        Dim itm As ListViewItem

        With lsv
            itm = .Items.Add(s_f(0))

            If rosso Then
                itm.ForeColor = System.Drawing.Color.Red
            Else
                itm.ForeColor = System.Drawing.Color.Black
            End If

            For i = 1 To nCol
                itm.SubItems.Add(s_f(i))
            Next
        End With
    End Sub

    ''' <summary>
    ''' Maps the construction type chosen in the combo to its nominal life (10, 50 or 100) and
    ''' description. It then recomputes the return periods and, if a site is already located, the
    ''' interpolated parameters, and shows the updated life values. Text matching none of the three
    ''' cases leaves the life at 0, which the reference period rule raises to 35.
    ''' </summary>
    Public Sub Azioni_TipoCotruzione()
        Dim vn As Short
        QuadReticolo.IndexTipoCostruzione = cmb_tipoCostruzione.SelectedIndex
        Select Case cmb_tipoCostruzione.Text
            Case "Tipo 1"
                lbl_descrizioneTipoCostruzione.Text = "Opere provvisorie – Opere provvisionali - Strutture in fase costruttiva"
                vn = 10
            Case "Tipo 2"
                lbl_descrizioneTipoCostruzione.Text = "Opere ordinarie, ponti, opere infrastrutturali e dighe di dimensioni contenute o di importanza normale "
                vn = 50
            Case "Tipo 3"
                lbl_descrizioneTipoCostruzione.Text = "Grandi opere, ponti, opere infrastrutturali e dighe di grandi dimensioni o di importanza strategica "
                vn = 100
        End Select
        QuadReticolo.TipoCostruzione = cmb_tipoCostruzione.Text
        QuadReticolo.VitaNominale = vn
        CalcolaParametriSisma()
        compila_Vita()
    End Sub

    ''' <summary>
    ''' Same pattern for the use class: each class sets its description, its text and its use
    ''' coefficient (0.7, 1, 1.5 or 2). The reference period then becomes the larger of 35 and life
    ''' times coefficient, e.g. 50 * 1.5 = 75.
    ''' </summary>
    Public Sub Azioni_ClasseEdificio()
        Dim cu As Single
        QuadReticolo.IndexClasseEdificio = cmb_classeEdificio.SelectedIndex
        Select Case cmb_classeEdificio.Text
            Case "Classe I"
                lbl_descrizioneclasseEdificio.Text = "Costruzioni con presenza solo occasionale di persone, edifici agricoli. "
                QuadReticolo.ClasseEdificioTxt = "Classe I"
                cu = 0.7
            Case "Classe II"
                lbl_descrizioneclasseEdificio.Text = "Costruzioni il cui uso preveda normali affollamenti, senza contenuti pericolosi per l’ambiente e senza funzioni pubbliche e sociali essenziali. Industrie con attività non pericolose per l’ambiente. Ponti, opere infrastrutturali, reti viarie non ricadenti in Classe d’uso III o in Classe d’uso IV, reti ferroviarie la cui interruzione non provochi situazioni di emergenza. Dighe il cui collasso non provochi conseguenze rilevanti. "
                QuadReticolo.ClasseEdificioTxt = "Classe II"
                cu = 1
            Case "Classe III"
                lbl_descrizioneclasseEdificio.Text = "Costruzioni il cui uso preveda affollamenti significativi. Industrie con attività pericolose per l’ambiente. Reti viarie extraurbane non ricadenti in Classe d’uso IV. Ponti e reti ferroviarie la cui interruzione provochi situazioni di emergenza. Dighe rilevanti per le conseguenze di un loro eventuale collasso.  "
                QuadReticolo.ClasseEdificioTxt = "Classe III"
                cu = 1.5
            Case "Classe IV"
                lbl_descrizioneclasseEdificio.Text = "Costruzioni con funzioni pubbliche o strategiche importanti, anche con riferimento alla gestione della protezione civile in caso di calamità. Industrie con attività particolarmente pericolose per l’ambiente. Reti viarie di tipo A o B,  di cui al D.M. 5 novembre 2001, n. 6792, Norme funzionali e geometriche per la costruzione delle strade, e di tipo C quando appartenenti ad itinerari di collegamento tra capoluoghi di provincia non altresì serviti da strade di tipo A o B. Ponti e reti ferroviarie di importanza critica per il mantenimento delle vie di comunicazione, particolarmente dopo un evento sismico. Dighe connesse al funzionamento di acquedotti e a impianti di produzione di energia elettrica. "
                QuadReticolo.ClasseEdificioTxt = "Classe IV"
                cu = 2
        End Select
        QuadReticolo.coefficenteDuso = cu
        CalcolaParametriSisma()
        compila_Vita()
    End Sub

    ''' <summary>
    ''' Only updates the roughness description from the combo text. Unlike azioni_rugosità it
    ''' neither touches the wind record nor recalculates.
    ''' </summary>
    Public Sub Azioni_ClasseRugosità()

        Select Case cmb_Rugosità.Text
            Case "A"
                lbl_rugosità.Text = "Aree urbane in cui almeno il 15% della superficie sia coperto da edifici la cui altezza media superi i 15 m  "
            Case "B"
                lbl_rugosità.Text = "Aree urbane (non di classe A), suburbane, industriali e boschive  "
            Case "C"
                lbl_rugosità.Text = "Aree con ostacoli diffusi (alberi, case, muri, recinzioni,....); aree con rugosità non riconducibile alle classi A, B, D "
            Case "D"
                lbl_rugosità.Text = "Aree prive di ostacoli (aperta campagna, aeroporti, aree agricole, pascoli, zone paludose o sabbiose, superfici innevate o ghiacciate,....)  "
            Case Else
                Exit Sub
        End Select

    End Sub

#End Region


    ''' <summary>
    ''' Any change of q reruns the full soil step, which in turn reruns the interpolation and the
    ''' spectrum, so the spectrum always reflects the new mu.
    ''' </summary>
    Public Sub azioni_q()
        q = TxtToSng(txt_q.Text)
        azioni_suolo()
    End Sub

    ''' <summary>
    ''' Locates the grid around coordinates typed by the user rather than around a municipality. It
    ''' finds the nearest grid node in each of the four quadrants around the point, measures the
    ''' great-circle distance to each, and then recomputes the seismic, wind and snow results. Wind
    ''' and snow still use the selected municipality's region, province and altitude held in Comune.
    ''' </summary>
    Public Sub azioni_coordinate(ByVal longit As Single, ByVal latid As Single)

        Dim diffLong, diffLat, dist As Single
        Dim max1, max2, max3, max4 As Single
        ' Starting bests of 1000, in degree units, exceed any distance within the grid, so the
        ' first node found in each quadrant is always accepted.
        max1 = 1000 : max2 = 1000 : max3 = 1000 : max4 = 1000


        ' The selection distance is plain Euclidean in degrees, which is enough to rank nodes;
        ' great-circle kilometres are computed only for the four winners. The quadrants are p1
        ' west-south, p2 east-south, p3 west-north and p4 east-north of the point. The comparisons
        ' are strict, so a node on exactly the same longitude or latitude as the point belongs to
        ' no quadrant.
        For i As Integer = 1 To pericolosità.Length - 1
            diffLong = pericolosità(i).longitudine
            diffLat = pericolosità(i).latitudine

            dist = Math.Sqrt((longit - diffLong) ^ 2 + (latid - diffLat) ^ 2)
            If (dist < max1) And ((diffLong - longit < 0) And (diffLat - latid < 0)) Then
                max1 = dist
                QuadReticolo.p1_index = i
            End If

            If (dist < max2) And ((diffLong - longit > 0) And (diffLat - latid < 0)) Then
                max2 = dist
                QuadReticolo.p2_index = i
            End If

            If (dist < max3) And ((diffLong - longit < 0) And (diffLat - latid > 0)) Then
                max3 = dist
                QuadReticolo.p3_index = i
            End If

            If (dist < max4) And ((diffLong - longit > 0) And (diffLat - latid > 0)) Then
                max4 = dist
                QuadReticolo.p4_index = i
            End If
        Next

        With QuadReticolo
            ' Each corner keeps a copy of its grid record together with its distance in
            ' kilometres, whose inverse CalcolaParametriSisma uses as the weight.
            .p1 = pericolosità(.p1_index) : .p1_dist = DistanzaFra2PuntiTerrestri(latid, longit, .p1.latitudine, .p1.longitudine)
            .p2 = pericolosità(.p2_index) : .p2_dist = DistanzaFra2PuntiTerrestri(latid, longit, .p2.latitudine, .p2.longitudine)
            .p3 = pericolosità(.p3_index) : .p3_dist = DistanzaFra2PuntiTerrestri(latid, longit, .p3.latitudine, .p3.longitudine)
            .p4 = pericolosità(.p4_index) : .p4_dist = DistanzaFra2PuntiTerrestri(latid, longit, .p4.latitudine, .p4.longitudine)

            ' Coordinates of exactly 0, 0 leave the corner labels untouched; the grid data and
            ' distances above are still recomputed.
            If latid = 0 And longit = 0 Then
            Else
                lbl_puntoReticolo1.Text = .p1.id.ToString & "-> " & Format(.p1.longitudine, "0.000") & " - " & Format(.p1.latitudine, "0.000")
                lbl_puntoReticolo2.Text = .p2.id.ToString & "-> " & Format(.p2.longitudine, "0.000") & " - " & Format(.p2.latitudine, "0.000")
                lbl_puntoReticolo3.Text = .p3.id.ToString & "-> " & Format(.p3.longitudine, "0.000") & " - " & Format(.p3.latitudine, "0.000")
                lbl_puntoReticolo4.Text = .p4.id.ToString & "-> " & Format(.p4.longitudine, "0.000") & " - " & Format(.p4.latitudine, "0.000")
                lbl_distReticolo1.Text = Format(.p1_dist, "0.0000")
                lbl_distReticolo2.Text = Format(.p2_dist, "0.0000")
                lbl_distReticolo3.Text = Format(.p3_dist, "0.0000")
                lbl_distReticolo4.Text = Format(.p4_dist, "0.0000")
            End If

            .punto.longitudine = longit
            .punto.latitudine = latid
        End With


        ' Marks the corners as valid so that CalcolaParametriSisma performs the interpolation.
        flagComune = True
        CalcolaParametriSisma()

        lbl_Regione.Text = Comune.regione
        lbl_Provincia.Text = "(" & Comune.provincia & ")"
        AzioniLocalitàVento()
        calcola_neve()
    End Sub

    ''' <summary>
    ''' Handles a choice in the municipality combo. comunisel was built by Azioni_Key with an empty
    ''' slot 0, so the combo index is shifted by one. The method shows and stores the municipality,
    ''' runs the same four-quadrant grid search as azioni_coordinate from the archived coordinates,
    ''' recalculates the seismic parameters, wind zone and snow load, and finally refreshes the
    ''' output record.
    ''' </summary>
    Public Sub Azioni_Comuni()
        QuadReticolo.TextComune = cmb_comune.Text
        Dim i As Integer
        i = cmb_comune.SelectedIndex + 1
        If i > 0 Then
            With Me.comunisel(i)
                lbl_longitudine.Text = .longitudine
                lbl_latitudine.Text = .latitudine
                Comune = comunisel(i)
                Dim Longit, Latid, diffLong, diffLat, dist As Single
                Dim max1, max2, max3, max4 As Single
                ' The archive stores coordinates as Single; passing them through TxtToSng converts
                ' them to text and back.
                Longit = TxtToSng(comunisel(i).longitudine)
                Latid = TxtToSng(comunisel(i).latitudine)
                max1 = 1000 : max2 = 1000 : max3 = 1000 : max4 = 1000

                For i = 1 To pericolosità.Length - 1
                    diffLong = pericolosità(i).longitudine
                    diffLat = pericolosità(i).latitudine

                    dist = Math.Sqrt((Longit - diffLong) ^ 2 + (Latid - diffLat) ^ 2)
                    If (dist < max1) And ((diffLong - Longit < 0) And (diffLat - Latid < 0)) Then
                        max1 = dist
                        QuadReticolo.p1_index = i
                    End If

                    If (dist < max2) And ((diffLong - Longit > 0) And (diffLat - Latid < 0)) Then
                        max2 = dist
                        QuadReticolo.p2_index = i
                    End If

                    If (dist < max3) And ((diffLong - Longit < 0) And (diffLat - Latid > 0)) Then
                        max3 = dist
                        QuadReticolo.p3_index = i
                    End If


                    If (dist < max4) And ((diffLong - Longit > 0) And (diffLat - Latid > 0)) Then
                        max4 = dist
                        QuadReticolo.p4_index = i
                    End If
                Next

                With QuadReticolo
                    ' Distances are measured from the municipality's own coordinates, so the
                    ' corner weights change whenever a different municipality is chosen.
                    .p1 = pericolosità(.p1_index) : .p1_dist = DistanzaFra2PuntiTerrestri(Latid, Longit, .p1.latitudine, .p1.longitudine)
                    .p2 = pericolosità(.p2_index) : .p2_dist = DistanzaFra2PuntiTerrestri(Latid, Longit, .p2.latitudine, .p2.longitudine)
                    .p3 = pericolosità(.p3_index) : .p3_dist = DistanzaFra2PuntiTerrestri(Latid, Longit, .p3.latitudine, .p3.longitudine)
                    .p4 = pericolosità(.p4_index) : .p4_dist = DistanzaFra2PuntiTerrestri(Latid, Longit, .p4.latitudine, .p4.longitudine)

                    lbl_puntoReticolo1.Text = .p1.id.ToString & "-> " & Format(.p1.longitudine, "0.000") & " - " & Format(.p1.latitudine, "0.000")
                    lbl_puntoReticolo2.Text = .p2.id.ToString & "-> " & Format(.p2.longitudine, "0.000") & " - " & Format(.p2.latitudine, "0.000")
                    lbl_puntoReticolo3.Text = .p3.id.ToString & "-> " & Format(.p3.longitudine, "0.000") & " - " & Format(.p3.latitudine, "0.000")
                    lbl_puntoReticolo4.Text = .p4.id.ToString & "-> " & Format(.p4.longitudine, "0.000") & " - " & Format(.p4.latitudine, "0.000")
                    lbl_distReticolo1.Text = Format(.p1_dist, "0.0000")
                    lbl_distReticolo2.Text = Format(.p2_dist, "0.0000")
                    lbl_distReticolo3.Text = Format(.p3_dist, "0.0000")
                    lbl_distReticolo4.Text = Format(.p4_dist, "0.0000")

                    .punto.longitudine = Longit
                    .punto.latitudine = Latid
                End With

                flagComune = True
                CalcolaParametriSisma()
                lbl_Regione.Text = Comune.regione
                lbl_Provincia.Text = "(" & Comune.provincia & ")"
                ' Unlike azioni_coordinate, this path also shows the municipality's altitude,
                ' which calcolaVento and calcola_neve read from Comune.
                lbl_Altitudine.Text = Comune.altitudine
                AzioniLocalitàVento()
                calcola_neve()

            End With
        End If
        caricaVariabiliOut()
    End Sub
    ''' <summary>
    ''' Same grid search as Azioni_Comuni, but driven by the text-box and list-box search. With the
    ''' default -1 it takes the list-box selection shifted by one for the empty slot 0; CaricaSisma
    ''' passes 1 because it places its single match there. saltaVento skips the region labels, wind
    ''' and snow, leaving their previous values.
    ''' </summary>
    Public Sub Azioni_ComuniTXT(Optional ByVal indiceComune As Short = -1, Optional ByVal saltaVento As Boolean = False)
        Dim i As Short
        If indiceComune = -1 Then
            i = lsb_comune.SelectedIndex + 1
        Else
            i = indiceComune
        End If

        If i > 0 Then
            With Me.comunisel(i)
                lbl_longitudine.Text = .longitudine
                lbl_latitudine.Text = .latitudine
                Comune = comunisel(i)
                ' Hides the suggestion list and writes the chosen name with its province initials
                ' back into the text box.
                lsb_comune.Visible = False
                txt_comune.Text = Comune.località & "(" & Comune.ProvinciaSigla & ")"
                ' TextComune holds only the plain name; statoSisma treats an empty value as no
                ' municipality chosen.
                QuadReticolo.TextComune = Comune.località
                Dim Longit, Latid, diffLong, diffLat, dist As Single
                Dim max1, max2, max3, max4 As Single
                Longit = TxtToSng(comunisel(i).longitudine)
                Latid = TxtToSng(comunisel(i).latitudine)
                max1 = 1000 : max2 = 1000 : max3 = 1000 : max4 = 1000

                For j As Integer = 1 To pericolosità.Length - 1
                    diffLong = pericolosità(j).longitudine
                    diffLat = pericolosità(j).latitudine

                    dist = Math.Sqrt((Longit - diffLong) ^ 2 + (Latid - diffLat) ^ 2)
                    If (dist < max1) And ((diffLong - Longit < 0) And (diffLat - Latid < 0)) Then
                        max1 = dist
                        QuadReticolo.p1_index = j
                    End If

                    If (dist < max2) And ((diffLong - Longit > 0) And (diffLat - Latid < 0)) Then
                        max2 = dist
                        QuadReticolo.p2_index = j
                    End If

                    If (dist < max3) And ((diffLong - Longit < 0) And (diffLat - Latid > 0)) Then
                        max3 = dist
                        QuadReticolo.p3_index = j
                    End If


                    If (dist < max4) And ((diffLong - Longit > 0) And (diffLat - Latid > 0)) Then
                        max4 = dist
                        QuadReticolo.p4_index = j
                    End If
                Next

                With QuadReticolo
                    .p1 = pericolosità(.p1_index) : .p1_dist = DistanzaFra2PuntiTerrestri(Latid, Longit, .p1.latitudine, .p1.longitudine)
                    .p2 = pericolosità(.p2_index) : .p2_dist = DistanzaFra2PuntiTerrestri(Latid, Longit, .p2.latitudine, .p2.longitudine)
                    .p3 = pericolosità(.p3_index) : .p3_dist = DistanzaFra2PuntiTerrestri(Latid, Longit, .p3.latitudine, .p3.longitudine)
                    .p4 = pericolosità(.p4_index) : .p4_dist = DistanzaFra2PuntiTerrestri(Latid, Longit, .p4.latitudine, .p4.longitudine)

                    lbl_puntoReticolo1.Text = .p1.id.ToString & "-> " & Format(.p1.longitudine, "0.000") & " - " & Format(.p1.latitudine, "0.000")
                    lbl_puntoReticolo2.Text = .p2.id.ToString & "-> " & Format(.p2.longitudine, "0.000") & " - " & Format(.p2.latitudine, "0.000")
                    lbl_puntoReticolo3.Text = .p3.id.ToString & "-> " & Format(.p3.longitudine, "0.000") & " - " & Format(.p3.latitudine, "0.000")
                    lbl_puntoReticolo4.Text = .p4.id.ToString & "-> " & Format(.p4.longitudine, "0.000") & " - " & Format(.p4.latitudine, "0.000")
                    lbl_distReticolo1.Text = Format(.p1_dist, "0.0000")
                    lbl_distReticolo2.Text = Format(.p2_dist, "0.0000")
                    lbl_distReticolo3.Text = Format(.p3_dist, "0.0000")
                    lbl_distReticolo4.Text = Format(.p4_dist, "0.0000")

                    .punto.longitudine = Longit
                    .punto.latitudine = Latid
                End With

                flagComune = True
                CalcolaParametriSisma()
                If Not saltaVento Then
                    lbl_Regione.Text = Comune.regione
                    lbl_Provincia.Text = "(" & Comune.provincia & ")"
                    lbl_Altitudine.Text = Comune.altitudine
                    AzioniLocalitàVento()
                    calcola_neve()
                End If

            End With
        End If
    End Sub


    ''' <summary>
    ''' On Enter, once at least three characters are typed, refills the combo with every
    ''' municipality whose name starts with the text, compared in upper case. comunisel is rebuilt
    ''' in the same order, so combo index k maps to comunisel(k + 1). Other keys and shorter text
    ''' leave the list as it was.
    ''' </summary>
    Public Sub Azioni_Key(ByVal car As Char)


        If car = ChrW(Keys.Enter) And cmb_comune.Text.Length >= 3 Then

            cmb_comune.Items.Clear()

            Dim nomeComune As String
            nomeComune = UCase(cmb_comune.Text)
            Dim Str_min As String
            Dim conta As Single
            ReDim comunisel(0)
            conta = 0

            ' A linear scan of the whole archive per search, keeping archive order; prefix
            ' matching means "ROMA" also lists names that merely begin with it.
            For i As Integer = 1 To Me.coordinate.Length - 1
                Str_min = UCase(coordinate(i).località)
                If Str_min.StartsWith(nomeComune) = True Then
                    cmb_comune.Items.Add(Me.coordinate(i).località)
                    conta += 1
                    ReDim Preserve Me.comunisel(conta)
                    comunisel(conta) = Me.coordinate(i)
                End If
            Next

        End If
    End Sub
    ''' <summary>
    ''' Live search for the text box. The pressed character is not yet part of Text, so it is
    ''' appended before matching and counted in the length test; Backspace takes the last one off
    ''' instead. From three characters on, the list box shows every municipality whose name starts
    ''' with that text, compared in upper case, and comunisel is rebuilt in parallel; shorter input
    ''' hides the list.
    ''' </summary>
    Public Sub Azioni_KeyTXT(ByVal car As Char)

        Dim testo As String = txt_comune.Text & car
        If car = ChrW(Keys.Back) Then testo = Left(txt_comune.Text, Math.Max(txt_comune.Text.Length - 1, 0))
        If testo.Length >= 3 Then
            lsb_comune.Visible = True
            lsb_comune.Items.Clear()
            Dim nomeComune As String
            nomeComune = UCase(testo)
            Dim Str_min As String
            Dim conta As Single
            ReDim comunisel(0)
            conta = 0

            For i As Integer = 1 To Me.coordinate.Length - 1
                Str_min = UCase(coordinate(i).località)
                If Str_min.StartsWith(nomeComune) = True Then
                    lsb_comune.Items.Add(Me.coordinate(i).località)
                    conta += 1
                    ReDim Preserve Me.comunisel(conta)
                    comunisel(conta) = Me.coordinate(i)
                End If
            Next
        Else
            lsb_comune.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Reads the two archives produced by the import routines: the municipality list with codes,
    ''' coordinates and altitude, and the seismic hazard grid. Both are deserialized with
    ''' BinaryFormatter, so the stored types must match structCoordinate and structPericolosità
    ''' field for field.
    ''' </summary>
    Public Sub caricaArchiviComuni()

        Dim SR As New FileStream(Dir_risorse & "Coordinate assemblate 2018.VLW", FileMode.Open, FileAccess.Read)
        Dim sb As New BinaryFormatter()
        Dim myObject As Object = sb.Deserialize(SR)
        coordinate = DirectCast(myObject, structCoordinate())
        SR.Close()

        Dim SR1 As New FileStream(Dir_risorse & "\Pericolosità.VLW", FileMode.Open)
        Dim sb1 As New BinaryFormatter()
        pericolosità = sb1.Deserialize(SR1)
        SR1.Close()


    End Sub


#Region "suolo"
    ''' <summary>
    ''' Derives the stratigraphic factors from the chosen soil category for each limit state, sets
    ''' the topography factors, and then reruns the interpolation and the spectrum. The soil factors
    ''' read the ag, Fo and Tc* already in QuadReticolo.punto, so a site must have been interpolated
    ''' beforehand for them to reflect it.
    ''' </summary>
    Public Sub azioni_suolo()


        Dim ss As Single
        Dim cc As Single

        QuadReticolo.IndexTipoSuolo = cmb_TipoSuolo.SelectedIndex
        QuadReticolo.IndexCatTopog = cmb_catTopog.SelectedIndex

        ' Topography and soil are decoded from the visible combo text; the indexes stored above
        ' are kept only for restoring and for statoSisma.
        Select Case cmb_catTopog.Text
            Case "T1"
                CategoriaTopografica = topografie.T1
            Case "T2"
                CategoriaTopografica = topografie.T2
            Case "T3"
                CategoriaTopografica = topografie.T3
            Case "T4"
                CategoriaTopografica = topografie.T4
        End Select
        Select Case cmb_TipoSuolo.Text
            Case "A"
                TipoSuolo = suoli.A
            Case "B"
                TipoSuolo = suoli.B
            Case "C"
                TipoSuolo = suoli.C
            Case "D"
                TipoSuolo = suoli.D
            Case "E"
                TipoSuolo = suoli.E
        End Select

        Dim fo, ag, tc As Single
        ' One pass per limit state: load that state's Fo, ag and Tc*, compute the factors for the
        ' soil class, and store them in the matching fields.
        For stato As Short = 1 To 4
            Select Case stato
                Case 1
                    fo = QuadReticolo.punto.Fo_SLO
                    ag = QuadReticolo.punto.ag_SLO
                    tc = QuadReticolo.punto.Tcò_SLO
                Case 2
                    fo = QuadReticolo.punto.Fo_SLD
                    ag = QuadReticolo.punto.ag_SLD
                    tc = QuadReticolo.punto.Tcò_SLD
                Case 3
                    fo = QuadReticolo.punto.Fo_SLV
                    ag = QuadReticolo.punto.ag_SLV
                    tc = QuadReticolo.punto.Tcò_SLV
                Case 4
                    fo = QuadReticolo.punto.Fo_SLC
                    ag = QuadReticolo.punto.ag_SLC
                    tc = QuadReticolo.punto.Tcò_SLC
            End Select
            ' For each soil class cc grows as Tc* shrinks, and ss falls as Fo * ag grows, with ss
            ' clamped to the class limits. For soil C with Fo = 2.5 and ag = 0.2: ss = 1.7 - 0.6 *
            ' 0.5 = 1.4, inside 1..1.5; with Tc* = 0.3, cc = 1.05 * 0.3^-0.33, about 1.56. Soil A
            ' leaves both at 1.
            Select Case TipoSuolo
                Case suoli.A
                    cc = 1
                    ss = 1
                Case suoli.B
                    cc = 1.1 * tc ^ -0.2
                    ss = 1.4 - 0.4 * fo * ag
                    If ss < 1 Then ss = 1
                    If ss > 1.2 Then ss = 1.2
                Case suoli.C
                    cc = 1.05 * tc ^ -0.33
                    ss = 1.7 - 0.6 * fo * ag
                    If ss < 1 Then ss = 1
                    If ss > 1.5 Then ss = 1.5
                Case suoli.D
                    cc = 1.25 * tc ^ -0.5
                    ss = 2.4 - 1.5 * fo * ag
                    If ss < 0.9 Then ss = 0.9
                    If ss > 1.8 Then ss = 1.8
                Case suoli.E
                    cc = 1.15 * tc ^ -0.4
                    ss = 2 - 1.1 * fo * ag
                    If ss < 1 Then ss = 1
                    If ss > 1.6 Then ss = 1.6
                Case Else
                    ss = 0
            End Select
            Select Case stato
                Case 1
                    QuadReticolo.punto.ss_SLO = ss
                    QuadReticolo.punto.cc_SLO = cc
                Case 2
                    QuadReticolo.punto.ss_SLD = ss
                    QuadReticolo.punto.cc_SLD = cc
                Case 3
                    QuadReticolo.punto.ss_SLV = ss
                    QuadReticolo.punto.cc_SLV = cc
                Case 4
                    QuadReticolo.punto.ss_SLC = ss
                    QuadReticolo.punto.cc_SLC = cc
            End Select
        Next


        ' Topography factors must be set before CalcolaParametriSisma_1, whose guard tests st_SLO.
        AzioniTopografia()

        CalcolaParametriSisma()
        CalcolaParametriSisma_1()


    End Sub

    ''' <summary>
    ''' Sets the same topography factor for all four limit states: 1 for T1, 1.2 for T2 and T3, and
    ''' 1.4 for T4. A category not yet decoded keeps the enum default T1.
    ''' </summary>
    Public Sub AzioniTopografia()
        Dim st As Single
        For stato As Short = 1 To 4
            Select Case CategoriaTopografica
                Case topografie.T1
                    st = 1
                Case topografie.T2
                    st = 1.2
                Case topografie.T3
                    st = 1.2
                Case topografie.T4
                    st = 1.4
            End Select
            Select Case stato
                Case 1
                    QuadReticolo.punto.st_SLO = st
                Case 2
                    QuadReticolo.punto.st_SLD = st
                Case 3
                    QuadReticolo.punto.st_SLV = st
                Case 4
                    QuadReticolo.punto.st_SLC = st
            End Select
        Next

    End Sub

#End Region

#Region "local"

    ''' <summary>
    ''' Linear search of the province table by initials, skipping the empty slot 0; the index found
    ''' is returned through the String return type. When nothing matches it shows a message and
    ''' returns no value.
    ''' </summary>
    Public Function TornaProvincia(ByVal siglaProv As String, ByVal province() As fileProvincies) As String
        Dim posizione As Short = -1
        For i As Integer = 1 To province.Length - 1
            If siglaProv = province(i).siglaProvincia Then
                posizione = i
                Exit For
            End If
        Next
        If posizione = -1 Then
            MessageBox.Show("provincia non trovata")
        Else
            Return posizione
        End If
    End Function

    ''' <summary>
    ''' Same search over the geographic table by ISTAT code. Both codes are Single, so they must
    ''' match exactly.
    ''' </summary>
    Public Function TornaCoordinate(ByVal istat As Single, ByVal geo() As fileGEO) As String
        Dim coord As Short = -1
        For i As Integer = 1 To geo.Length - 1
            If istat = geo(i).codIstat Then
                coord = i
                Exit For
            End If
        Next
        If coord = -1 Then
            MessageBox.Show("coordinate non trovate")
        Else
            Return coord
        End If
    End Function

    ''' <summary>
    ''' Finds the province row whose numeric code equals codprov; Val makes the comparison numeric.
    ''' When nothing matches it returns 0, which points at the empty slot 0 of the table.
    ''' </summary>
    Public Function TornaProv(ByVal codprov As Short, ByVal province() As prov) As String
        Dim i, k, trovato As Short
        k = province.Length - 1
        For i = 1 To k
            If Val(codprov) = Val(province(i).CodPro) Then
                trovato = i
                Exit For
            End If
        Next
        Return trovato
    End Function

#End Region

#Region "funzioni app"

    ''' <summary>
    ''' True only when the building type, use class, soil category and topography are all selected,
    ''' a municipality name is stored and q is positive. The result is kept in the shared statoS
    ''' field.
    ''' </summary>
    ReadOnly Property statoSisma() As Object
        Get
            statoS = True
            With Me.QuadReticolo
                If .IndexCatTopog < 0 Then statoS = False
                If .IndexClasseEdificio < 0 Then statoS = False
                If .IndexTipoCostruzione < 0 Then statoS = False
                If .IndexTipoSuolo < 0 Then statoS = False
                If .TextComune = "" Then statoS = False
                If Me.q <= 0 Then statoS = False
            End With
            Return statoS
        End Get
    End Property

    ''' <summary>
    ''' Default indexer returning the design spectral value for the requested limit state; values
    ''' outside the enum return 0.
    ''' </summary>
    Default ReadOnly Property Se(ByVal e As stato) As Object
        Get
            Dim i As Single = 0
            With Me.QuadReticolo.punto
                Select Case e
                    Case stato.SLO
                        i = .Se_SLO
                    Case stato.SLD
                        i = .Se_SLD
                    Case stato.SLV
                        i = .Se_SLV
                    Case stato.SLC
                        i = .Se_SLC
                End Select
            End With
            Return i
        End Get
    End Property
    ''' <summary>
    ''' Same lookup for the q = 1 spectral values.
    ''' </summary>
    ReadOnly Property Se_q1(ByVal e As stato) As Object
        Get
            Dim i As Single = 0
            With Me.QuadReticolo.punto
                Select Case e
                    Case stato.SLO
                        i = .Se_SLO_q1
                    Case stato.SLD
                        i = .Se_SLD_q1
                    Case stato.SLV
                        i = .Se_SLV_q1
                    Case stato.SLC
                        i = .Se_SLC_q1
                End Select
            End With
            Return i
        End Get
    End Property

#End Region

#Region "carica variabili"

    ''' <summary>
    ''' Restores a saved seismic setup onto the form and recomputes it, and the order matters. Type
    ''' and class come first, so the reference period is set. The municipality is then found by
    ''' exact upper-case name and placed in comunisel(1), and soil, topography and q go into the
    ''' controls. The grid search runs through Azioni_ComuniTXT(1), and custom coordinates replace
    ''' it when chkCoordinate is set. Finally the soil, topography and spectrum steps run, with q
    ''' taken from coeffq.
    ''' </summary>
    Public Sub CaricaSisma(ByVal IndexTipoCostruzione, ByVal IndexClasseEdificio, ByVal TextComune, ByVal IndexTipoSuolo, ByVal indexCatTopog, ByVal coeffq, ByVal sp, ByVal chkCoordinate, ByVal longit, ByVal latit, ByVal longitCom, ByVal latitCom)


        cmb_tipoCostruzione.Enabled = True
        cmb_tipoCostruzione.SelectedIndex = IndexTipoCostruzione
        cmb_classeEdificio.Enabled = True
        cmb_classeEdificio.SelectedIndex = IndexClasseEdificio

        Dim vn As Short
        QuadReticolo.IndexTipoCostruzione = cmb_tipoCostruzione.SelectedIndex

        Select Case cmb_tipoCostruzione.Text
            Case "Tipo 1"
                lbl_descrizioneTipoCostruzione.Text = "Opere provvisorie – Opere provvisionali - Strutture in fase costruttiva"
                vn = 10
            Case "Tipo 2"
                lbl_descrizioneTipoCostruzione.Text = "Opere ordinarie, ponti, opere infrastrutturali e dighe di dimensioni contenute o di importanza normale "
                vn = 50
            Case "Tipo 3"
                lbl_descrizioneTipoCostruzione.Text = "Grandi opere, ponti, opere infrastrutturali e dighe di grandi dimensioni o di importanza strategica "
                vn = 100
        End Select

        Dim cu As Single
        QuadReticolo.TipoCostruzione = cmb_tipoCostruzione.Text
        QuadReticolo.VitaNominale = vn
        Select Case cmb_classeEdificio.Text
            Case "Classe I"
                lbl_descrizioneclasseEdificio.Text = "Costruzioni con presenza solo occasionale di persone, edifici agricoli. "
                QuadReticolo.ClasseEdificioTxt = "Classe I"
                cu = 0.7
            Case "Classe II"
                lbl_descrizioneclasseEdificio.Text = "Costruzioni il cui uso preveda normali affollamenti, senza contenuti pericolosi per l’ambiente e senza funzioni pubbliche e sociali essenziali. Industrie con attività non pericolose per l’ambiente. Ponti, opere infrastrutturali, reti viarie non ricadenti in Classe d’uso III o in Classe d’uso IV, reti ferroviarie la cui interruzione non provochi situazioni di emergenza. Dighe il cui collasso non provochi conseguenze rilevanti. "
                QuadReticolo.ClasseEdificioTxt = "Classe II"
                cu = 1
            Case "Classe III"
                lbl_descrizioneclasseEdificio.Text = "Costruzioni il cui uso preveda affollamenti significativi. Industrie con attività pericolose per l’ambiente. Reti viarie extraurbane non ricadenti in Classe d’uso IV. Ponti e reti ferroviarie la cui interruzione provochi situazioni di emergenza. Dighe rilevanti per le conseguenze di un loro eventuale collasso.  "
                QuadReticolo.ClasseEdificioTxt = "Classe III"
                cu = 1.5
            Case "Classe IV"
                lbl_descrizioneclasseEdificio.Text = "Costruzioni con funzioni pubbliche o strategiche importanti, anche con riferimento alla gestione della protezione civile in caso di calamità. Industrie con attività particolarmente pericolose per l’ambiente. Reti viarie di tipo A o B,  di cui al D.M. 5 novembre 2001, n. 6792, Norme funzionali e geometriche per la costruzione delle strade, e di tipo C quando appartenenti ad itinerari di collegamento tra capoluoghi di provincia non altresì serviti da strade di tipo A o B. Ponti e reti ferroviarie di importanza critica per il mantenimento delle vie di comunicazione, particolarmente dopo un evento sismico. Dighe connesse al funzionamento di acquedotti e a impianti di produzione di energia elettrica. "
                QuadReticolo.ClasseEdificioTxt = "Classe IV"
                cu = 2
        End Select
        QuadReticolo.IndexClasseEdificio = cmb_classeEdificio.SelectedIndex

        QuadReticolo.coefficenteDuso = cu
        CalcolaParametriSisma()
        compila_Vita()

        spost = sp
        txt_comune.Enabled = True
        txt_comune.Text = TextComune


        Dim nomeComune, Str_min As String

        ' A name with no exact match leaves comunisel(1) as an empty record, so the grid search
        ' then starts from zero coordinates.
        ReDim Me.comunisel(1)
        nomeComune = UCase(TextComune)
        ' Exact comparison, unlike the prefix match of the interactive searches, so the saved name
        ' must equal the archive name apart from letter case.
        For i As Short = 1 To Me.coordinate.Length - 1
            Str_min = UCase(coordinate(i).località)
            If Str_min = nomeComune Then
                comunisel(1) = Me.coordinate(i)
                Exit For
            End If
        Next

        cmb_TipoSuolo.Enabled = True
        cmb_TipoSuolo.SelectedIndex = IndexTipoSuolo
        cmb_catTopog.Enabled = True
        cmb_catTopog.SelectedIndex = indexCatTopog
        txt_q.Enabled = True
        txt_q.Text = coeffq

        Azioni_ComuniTXT(1)

        ' Custom coordinates replace the corner nodes found from the municipality, while Comune
        ' and its altitude stay those of the municipality.
        If chkCoordinate Then
            chk_coordinate.Enabled = True
            chk_coordinate.Checked = True
            txt_Longitudine.Text = Format(longit, "0.0000")
            txt_latitudine.Text = Format(latit, "0.0000")
            lbl_longitudine.Text = Format(longitCom, "0.0000")
            lbl_latitudine.Text = Format(latitCom, "0.0000")
            azioni_coordinate(longit, latit)
        End If

        QuadReticolo.IndexTipoSuolo = cmb_TipoSuolo.SelectedIndex
        QuadReticolo.IndexCatTopog = cmb_catTopog.SelectedIndex

        Select Case cmb_catTopog.Text
            Case "T1"
                CategoriaTopografica = topografie.T1
            Case "T2"
                CategoriaTopografica = topografie.T2
            Case "T3"
                CategoriaTopografica = topografie.T3
            Case "T4"
                CategoriaTopografica = topografie.T4
        End Select

        Select Case cmb_TipoSuolo.Text
            Case "A"
                TipoSuolo = suoli.A
            Case "B"
                TipoSuolo = suoli.B
            Case "C"
                TipoSuolo = suoli.C
            Case "D"
                TipoSuolo = suoli.D
            Case "E"
                TipoSuolo = suoli.E
        End Select

        ' Repeats the soil and topography logic of azioni_suolo and AzioniTopografia, now using
        ' the parameters produced by the grid search above.
        Dim ss, cc, st As Single
        Dim fo, ag, Tc As Single
        For stato As Short = 1 To 4
            Select Case stato
                Case 1
                    fo = QuadReticolo.punto.Fo_SLO
                    ag = QuadReticolo.punto.ag_SLO
                    Tc = QuadReticolo.punto.Tcò_SLO
                Case 2
                    fo = QuadReticolo.punto.Fo_SLD
                    ag = QuadReticolo.punto.ag_SLD
                    Tc = QuadReticolo.punto.Tcò_SLD
                Case 3
                    fo = QuadReticolo.punto.Fo_SLV
                    ag = QuadReticolo.punto.ag_SLV
                    Tc = QuadReticolo.punto.Tcò_SLV
                Case 4
                    fo = QuadReticolo.punto.Fo_SLC
                    ag = QuadReticolo.punto.ag_SLC
                    Tc = QuadReticolo.punto.Tcò_SLC
            End Select
            Select Case TipoSuolo
                Case suoli.A
                    cc = 1
                    ss = 1
                Case suoli.B
                    cc = 1.1 * Tc ^ -0.2
                    ss = 1.4 - 0.4 * fo * ag
                    If ss < 1 Then ss = 1
                    If ss > 1.2 Then ss = 1.2
                Case suoli.C
                    cc = 1.05 * Tc ^ -0.33
                    ss = 1.7 - 0.6 * fo * ag
                    If ss < 1 Then ss = 1
                    If ss > 1.5 Then ss = 1.5
                Case suoli.D
                    cc = 1.25 * Tc ^ -0.5
                    ss = 2.4 - 1.5 * fo * ag
                    If ss < 0.9 Then ss = 0.9
                    If ss > 1.8 Then ss = 1.8
                Case suoli.E
                    cc = 1.15 * Tc ^ -0.4
                    ss = 2 - 1.1 * fo * ag
                    If ss < 1 Then ss = 1
                    If ss > 1.6 Then ss = 1.6
                Case Else
                    ss = 0
            End Select

            Select Case stato
                Case 1
                    QuadReticolo.punto.ss_SLO = ss
                    QuadReticolo.punto.cc_SLO = cc
                Case 2
                    QuadReticolo.punto.ss_SLD = ss
                    QuadReticolo.punto.cc_SLD = cc
                Case 3
                    QuadReticolo.punto.ss_SLV = ss
                    QuadReticolo.punto.cc_SLV = cc
                Case 4
                    QuadReticolo.punto.ss_SLC = ss
                    QuadReticolo.punto.cc_SLC = cc
            End Select

        Next

        For stato As Short = 1 To 4
            Select Case CategoriaTopografica
                Case topografie.T1
                    st = 1
                Case topografie.T2
                    st = 1.2
                Case topografie.T3
                    st = 1.2
                Case topografie.T4
                    st = 1.4
            End Select
            Select Case stato
                Case 1
                    QuadReticolo.punto.st_SLO = st
                Case 2
                    QuadReticolo.punto.st_SLD = st
                Case 3
                    QuadReticolo.punto.st_SLV = st
                Case 4
                    QuadReticolo.punto.st_SLC = st
            End Select
        Next
        ' q is assigned from the saved value directly rather than parsed from txt_q, so the
        ' spectrum uses the stored number.
        q = coeffq
        CalcolaParametriSisma_1()

    End Sub

#End Region

#Region "variabili vento"

    ''' <summary>
    ''' Reads the topography, dynamic and shape coefficients from their text boxes and recomputes
    ''' the wind pressure; statoVento requires all three to be positive.
    ''' </summary>
    Public Sub azioniCoeff()

        With vento
            .ct = TxtToSng(Txt_esposTop.Text)
            .cd = TxtToSng(txt_coeffDinamico.Text)
            .cp = TxtToSng(txt_coeffForma.Text)
        End With

        calcolaVento()
    End Sub

    ''' <summary>
    ''' Chooses the wind zone and its base speed Vb0, reference altitude A0 and factor Ks from the
    ''' municipality's region code, with a few province codes overriding their region. Regions not
    ''' listed fall to zone 9. It then shows the matching category picture and enables only the
    ''' category buttons allowed in that zone.
    ''' </summary>
    Public Sub AzioniLocalitàVento()
        With vento
            Select Case Comune.CodReg
                Case 6, 9, 12, 17, 19, 20
                    .zona = 1 : .Vb0 = 25 : .A0 = 1000 : .Ks = 0.4
                    ' Inside the first group of regions, province code 32 moves to zone 8 with its
                    ' own constants. Likewise province 80 moves to zone 4 in the third group, and
                    ' region 14 is split between zones 5 and 6 by province.
                    If Comune.CodPro = 32 Then
                        .zona = 8 : .Vb0 = 30 : .A0 = 1500 : .Ks = 0.5
                    End If
                Case 5
                    .zona = 2 : .Vb0 = 25 : .A0 = 750 : .Ks = 0.45
                Case 1, 2, 3, 4, 7, 10, 11, 13, 16, 18
                    .zona = 3 : .Vb0 = 27 : .A0 = 500 : .Ks = 0.37
                    If Comune.CodPro = 80 Then
                        .zona = 4 : .Vb0 = 28 : .A0 = 500 : .Ks = 0.36
                    End If
                Case 15
                    .zona = 4 : .Vb0 = 28 : .A0 = 500 : .Ks = 0.36
                Case 14
                    Select Case Comune.CodPro
                        Case 91, 92, 104, 105
                            .zona = 5 : .Vb0 = 28 : .A0 = 750 : .Ks = 0.4
                        Case Else
                            .zona = 6 : .Vb0 = 28 : .A0 = 500 : .Ks = 0.36
                    End Select
                Case 8
                    .zona = 7 : .Vb0 = 28 : .A0 = 1000 : .Ks = 0.54
                Case Else
                    .zona = 9 : .Vb0 = 31 : .A0 = 500 : .Ks = 0.32
            End Select

            ' The previous picture keeps its file open until it is disposed.
            Dim vecchiaImmagine As Image = Pbx_categoria.Image
            Select Case .zona
                Case 1 To 5
                    ' The picture file is read from Dir_supporto, which the UI constructor sets to
                    ' the resource folder; a missing file makes Image.FromFile throw.
                    Pbx_categoria.Image = Image.FromFile(Dir_supporto & "Zone 1-5.jpg")
                    rdb_1.Enabled = True
                    rdb_2.Enabled = True
                    rdb_3.Enabled = True
                    rdb_4.Enabled = True
                    rdb_5.Enabled = True
                    rdb_6.Enabled = True
                    ' Checking a button unchecks its siblings, and unchecking it again leaves none
                    ' selected. Each zone change therefore clears the previous category, and the
                    ' user must pick again.
                    rdb_4.Checked = True
                    rdb_4.Checked = False
                Case 6
                    Pbx_categoria.Image = Image.FromFile(Dir_supporto & "Zone 6.jpg")
                    rdb_1.Enabled = True
                    rdb_2.Enabled = True
                    rdb_3.Enabled = True
                    rdb_4.Enabled = True
                    rdb_5.Enabled = True
                    rdb_6.Enabled = False
                    rdb_4.Checked = True
                    rdb_4.Checked = False
                Case 7, 8
                    Pbx_categoria.Image = Image.FromFile(Dir_supporto & "Zone 7-8.jpg")
                    rdb_1.Enabled = True
                    rdb_2.Enabled = True
                    rdb_3.Enabled = True
                    rdb_4.Enabled = False
                    rdb_5.Enabled = False
                    rdb_6.Enabled = False
                    rdb_3.Checked = True
                    rdb_3.Checked = False
                Case 9
                    Pbx_categoria.Image = Image.FromFile(Dir_supporto & "Zone 9.jpg")
                    rdb_1.Enabled = True
                    rdb_2.Enabled = True
                    rdb_3.Enabled = False
                    rdb_4.Enabled = False
                    rdb_5.Enabled = False
                    rdb_6.Enabled = False
                    rdb_2.Checked = True
                    rdb_2.Checked = False

            End Select
            If vecchiaImmagine IsNot Nothing Then vecchiaImmagine.Dispose()
        End With

    End Sub

#End Region
    ''' <summary>
    ''' Takes the roughness class from the combo index, which matches ClRugosità order A to D, shows
    ''' its description and recomputes the exposure category.
    ''' </summary>
    Public Sub azioni_rugosità()
        With vento
            .index_rugosità = cmb_Rugosità.SelectedIndex
            .ClasseRugosità = .index_rugosità
            Select Case .ClasseRugosità
                Case ClRugosità.A
                    lbl_rugosità.Text = "Aree urbane in cui almeno il 15% della superficie sia coperto da edifici la cui altezza media superi i 15 m "
                Case ClRugosità.B
                    lbl_rugosità.Text = "Aree urbane (non di classe A), suburbane, industriali e boschive  "

                Case ClRugosità.C
                    lbl_rugosità.Text = "Aree con ostacoli diffusi (alberi, case, muri, recinzioni,....); aree con rugosità non riconducibile alle classi A, B, D  "
                Case ClRugosità.D
                    lbl_rugosità.Text = "a) Mare e relativa fascia costiera (entro 2 Km dalla costa)" & vbCrLf _
                                    & "b) Lago (con larghezza massima pari ad almeno 1 Km) e relativa fascia costiera (entro 1 Km dalla costa)" & vbCrLf _
                                    & "c) Aree prive di ostacoli o con al di più rari ostacoli isolati (aperta campagna, aeroporti, aree agricole, pascoli, zone paludose o sabbiose, superfici innevate o ghiacciate, ....)  "

            End Select
            Vento_azioni_categoria()
        End With
    End Sub


#Region "lsv categoria vento - copertura"
    ''' <summary>
    ''' Determines the terrain category from the checked radio button, then looks up the exposure
    ''' category in a table indexed by wind zone, roughness class and terrain category; combinations
    ''' marked X show a message. The exposure category sets kr, z0 and zmin, and the pressure is
    ''' recalculated.
    ''' </summary>
    Public Sub Vento_azioni_categoria()
        With vento
            ' Select Case True takes the first checked button; with none checked, categoria keeps
            ' its previous value.
            Select Case True
                Case rdb_1.Checked
                    .categoria = 1
                Case rdb_2.Checked
                    .categoria = 2
                Case rdb_3.Checked
                    .categoria = 3
                Case rdb_4.Checked
                    .categoria = 4
                Case rdb_5.Checked
                    .categoria = 5
                Case rdb_6.Checked
                    .categoria = 6
            End Select

            ' Zones 1 to 5 share one table, except where a nested Select on zona refines it; e.g.
            ' class C with category 2 gives II in zones 1 to 4 but III in zone 5.
            Select Case .zona
                Case 1 To 5
                    Select Case .ClasseRugosità
                        Case ClRugosità.A
                            Select Case .categoria
                                Case 1
                                    .esposizione = ClCategoria.X
                                    MessageBox.Show("categoria non prevista")
                                Case 2, 3
                                    .esposizione = ClCategoria.IV
                                Case 4, 5, 6
                                    .esposizione = ClCategoria.V
                            End Select
                        Case ClRugosità.B
                            Select Case .categoria
                                Case 1
                                    .esposizione = ClCategoria.X
                                    MessageBox.Show("categoria non prevista")
                                Case 2, 3
                                    .esposizione = ClCategoria.III
                                Case 4, 5, 6
                                    .esposizione = ClCategoria.IV
                            End Select
                        Case ClRugosità.C
                            Select Case .categoria
                                Case 1
                                    .esposizione = ClCategoria.X
                                    MessageBox.Show("categoria non prevista")
                                Case 2
                                    Select Case .zona
                                        Case 1 To 4
                                            .esposizione = ClCategoria.II
                                        Case 5
                                            .esposizione = ClCategoria.III
                                    End Select
                                Case 3, 4
                                    .esposizione = ClCategoria.IV
                                Case 5, 6
                                    .esposizione = ClCategoria.V
                            End Select
                        Case ClRugosità.D
                            Select Case .categoria
                                Case 1
                                    .esposizione = ClCategoria.I
                                Case 2, 3, 4
                                    .esposizione = ClCategoria.II
                                Case 5
                                    .esposizione = ClCategoria.III
                                Case 6
                                    Select Case .zona
                                        Case 1
                                            .esposizione = ClCategoria.IV
                                        Case 2 To 5
                                            .esposizione = ClCategoria.III
                                    End Select

                            End Select

                    End Select
                    '«««««««««««««««««««««««««««««««««««

                Case 6
                    ' Zone 6 has its own table; category 6 is disabled in that zone, so it has no
                    ' entry.
                    Select Case .ClasseRugosità
                        Case ClRugosità.A
                            Select Case .categoria
                                Case 1
                                    .esposizione = ClCategoria.X
                                    MessageBox.Show("categoria non prevista")
                                Case 2
                                    .esposizione = ClCategoria.III
                                Case 3
                                    .esposizione = ClCategoria.IV
                                Case 4, 5
                                    .esposizione = ClCategoria.V
                            End Select
                        Case ClRugosità.B
                            Select Case .categoria
                                Case 1
                                    .esposizione = ClCategoria.X
                                    MessageBox.Show("categoria non prevista")
                                Case 2
                                    .esposizione = ClCategoria.II
                                Case 3
                                    .esposizione = ClCategoria.III
                                Case 4, 5
                                    .esposizione = ClCategoria.IV
                            End Select
                        Case ClRugosità.C
                            Select Case .categoria
                                Case 1
                                    .esposizione = ClCategoria.X
                                    MessageBox.Show("categoria non prevista")
                                Case 2
                                    .esposizione = ClCategoria.II
                                Case 3, 4
                                    .esposizione = ClCategoria.III
                                Case 5
                                    .esposizione = ClCategoria.IV
                            End Select
                        Case ClRugosità.D
                            Select Case .categoria
                                Case 1, 2
                                    .esposizione = ClCategoria.I
                                Case 3, 4
                                    .esposizione = ClCategoria.II
                                Case 5
                                    .esposizione = ClCategoria.III
                            End Select

                    End Select
                    '«««««««««««««««««««««««««««««««««««

                Case 7 To 8
                    ' Zones 7 and 8 allow only categories 1 to 3; with roughness D and category 3
                    ' the zone decides between III and II.
                    Select Case .ClasseRugosità
                        Case ClRugosità.A, ClRugosità.B
                            Select Case .categoria
                                Case 1, 2
                                    .esposizione = ClCategoria.X
                                    MessageBox.Show("categoria non prevista")
                                Case 3
                                    .esposizione = ClCategoria.IV
                            End Select
                        Case ClRugosità.C
                            Select Case .categoria
                                Case 1, 2
                                    .esposizione = ClCategoria.X
                                    MessageBox.Show("categoria non prevista")
                                Case 3
                                    .esposizione = ClCategoria.III
                            End Select
                        Case ClRugosità.D
                            Select Case .categoria
                                Case 1
                                    .esposizione = ClCategoria.I
                                Case 2
                                    .esposizione = ClCategoria.II
                                Case 3
                                    Select Case .zona
                                        Case 7
                                            .esposizione = ClCategoria.III
                                        Case 8
                                            .esposizione = ClCategoria.II
                                    End Select
                            End Select


                    End Select
                    '««««««««««««««««««««««««««««««««««««

                Case 9
                    ' Zone 9 allows only categories 1 and 2.
                    Select Case .ClasseRugosità
                        Case ClRugosità.A, ClRugosità.B, ClRugosità.C
                            Select Case .categoria
                                Case 1
                                    .esposizione = ClCategoria.X
                                    MessageBox.Show("categoria non prevista")
                                Case 2
                                    .esposizione = ClCategoria.I
                            End Select
                    End Select
                    Select Case .ClasseRugosità
                        Case ClRugosità.D
                            Select Case .categoria
                                Case 1, 2
                                    .esposizione = ClCategoria.I
                            End Select
                    End Select
            End Select

            ' X, or any exposure not listed, leaves kr, z0 and zmin as they were, so the pressure
            ' is then computed with the previous category's constants.
            Select Case .esposizione
                Case ClCategoria.I
                    .kr = 0.17 : .z0 = 0.01 : .zmin = 2
                Case ClCategoria.II
                    .kr = 0.19 : .z0 = 0.05 : .zmin = 4
                Case ClCategoria.III
                    .kr = 0.2 : .z0 = 0.1 : .zmin = 5
                Case ClCategoria.IV
                    .kr = 0.22 : .z0 = 0.3 : .zmin = 8
                Case ClCategoria.V
                    .kr = 0.23 : .z0 = 0.7 : .zmin = 12
            End Select

        End With
        calcolaVento()
    End Sub
#End Region

    ''' <summary>
    ''' Sets the return period from the checked radio button (50, 10 or 5 years); with none checked,
    ''' Tr is unchanged. When called from calcolaVento, the salta flag suppresses the recalculation
    ''' to avoid recursion.
    ''' </summary>
    Public Sub vento_PeriodoRitorno()


        With vento
            Select Case True
                Case rdb_vento_Pritorno50.Checked
                    .Tr = 50
                Case rdb_vento_Pritorno10.Checked
                    .Tr = 10
                Case rdb_vento_Pritorno5.Checked
                    .Tr = 5
            End Select
            If Not salta Then calcolaVento()
        End With

    End Sub

    ''' <summary>
    ''' Computes the wind pressure in steps: altitude factor and base speed, return-period factor,
    ''' design speed, kinetic pressure, exposure coefficient at the building height, and finally
    ''' pressure = Qr * ce * cd * cp. Any exception inside is caught and ignored, leaving the labels
    ''' as they were, and the output record is refreshed in every case.
    ''' </summary>
    Public Sub calcolaVento()

        Try
            With vento
                ' Below the reference altitude ca is 1; above it, ca grows linearly. Zone 1, with
                ' A0 = 1000 and Ks = 0.4, at 1500 m gives ca = 1 + 0.4 * 0.5 = 1.2, so Vb = 25 *
                ' 1.2 = 30.
                If Comune.altitudine < .A0 Then
                    .ca = 1
                Else
                    .ca = 1 + .Ks * (Comune.altitudine / .A0 - 1)
                End If

                .Vb = .Vb0 * .ca

                ' A return period of 0 means none has been read yet, so it is taken from the radio
                ' buttons before cr is computed.
                If .Tr = 0 Then
                    salta = True
                    vento_PeriodoRitorno()
                    salta = False
                End If


                ' cr = 0.75 * sqrt(1 - 0.2 * ln(-ln(1 - 1 / Tr))). For Tr = 50: ln(0.98) =
                ' -0.0202, ln(0.0202) = -3.90, 1 + 0.78 = 1.78, and sqrt gives 1.334, which times
                ' 0.75 is about 1.00. The 50-year period therefore leaves the speed unchanged,
                ' while shorter periods reduce it.
                .cr = 0.75 * Math.Sqrt(1 - 0.2 * Math.Log(-Math.Log(1 - 1 / .Tr)))

                .Vr = .Vb * .cr

                ' Qr = 0.625 * Vr^2; for example Vr = 25 gives 390.6.
                .Qr = 0.625 * .Vr ^ 2

                ' The exposure coefficient uses the building height when it exceeds zmin, and zmin
                ' itself otherwise. For exposure II (kr 0.19, z0 0.05) with ct = 1 and a height of
                ' 10: ln(200) = 5.30, so ce = 0.0361 * 5.30 * (7 + 5.30), about 2.35.
                If Hedi > vento.zmin Then
                    .ce = (vento.kr ^ 2) * vento.ct * (Math.Log(Hedi / vento.z0)) * (7 + vento.ct * (Math.Log(Hedi / vento.z0)))
                Else
                    .ce = (vento.kr ^ 2) * vento.ct * (Math.Log(vento.zmin / vento.z0)) * (7 + vento.ct * (Math.Log(vento.zmin / vento.z0)))
                End If

                .pressione = .Qr * .ce * .cd * .cp

                ' A zero or negative pressure, e.g. while a coefficient is still 0, blanks the
                ' three labels. The displayed final pressure is the stored value divided by 10.
                If .pressione > 0 Then

                    lbl_velocitaRif.Text = Format(.Vb, "#0.00")
                    lbl_pressioneCinetica.Text = Format(.Qr, "#0")
                    lbl_pressioneFinale.Text = Format(.pressione / 10, "#0")

                Else
                    lbl_velocitaRif.Text = ""
                    lbl_pressioneCinetica.Text = ""
                    lbl_pressioneFinale.Text = ""
                End If

            End With
        Catch
        End Try

        caricaVariabiliOut()

    End Sub

    ''' <summary>
    ''' True only when a roughness class is chosen and ct, cd and cp are positive; it writes the
    ''' same statoS field used by statoSisma.
    ''' </summary>
    ReadOnly Property statoVento() As Object
        Get
            statoS = True
            With vento
                If .index_rugosità < 0 Then statoS = False
                If .ct <= 0 Then statoS = False
                If .cd <= 0 Then statoS = False
                If .cp <= 0 Then statoS = False
            End With

            Return statoS
        End Get
    End Property

    ''' <summary>
    ''' Restores saved wind inputs into the controls only: roughness index, the three coefficients,
    ''' terrain category and return period. No calculation is called from here.
    ''' </summary>
    Public Sub caricaVento(ByVal indexRug, ByVal CoeffCt, ByVal coeffCp, ByVal coeffCd, ByVal categoria, ByVal periodoRitorno)
        cmb_Rugosità.SelectedIndex = indexRug

        txt_coeffDinamico.Text = coeffCd

        txt_coeffForma.Text = coeffCp
        Txt_esposTop.Text = CoeffCt
        Select Case categoria
            Case 1
                rdb_1.Checked = True
            Case 2
                rdb_2.Checked = True
            Case 3
                rdb_3.Checked = True
            Case 4
                rdb_4.Checked = True
            Case 5
                rdb_5.Checked = True
            Case 6
                rdb_6.Checked = True
        End Select

        Select Case periodoRitorno
            Case 50
                rdb_vento_Pritorno50.Checked = True
            Case 10
                rdb_vento_Pritorno10.Checked = True
            Case 5
                rdb_vento_Pritorno5.Checked = True
        End Select
    End Sub


#Region "NEVE"

    ''' <summary>
    ''' Stores the exposure choice, reading the coefficient Ce from the combo text itself, so the
    ''' combo items must be numeric; the index selects the description. It then recomputes the snow
    ''' load.
    ''' </summary>
    Public Sub azioniEsposizioneNeve()

        Neve.indexEsposizione = cmb_Cesposizione.SelectedIndex
        Neve.Ce = TxtToSng(cmb_Cesposizione.Text)

        Select Case Neve.indexEsposizione
            Case 0
                lbl_Cesposizione.Text = "Aree pianeggianti non ostruite esposte su tutti i lati, senza costruzioni o alberi più alti. "
            Case 1
                lbl_Cesposizione.Text = "Aree in cui non è presente una significativa rimozione di neve sulla costruzione prodotta dal vento, a causa del terreno, altre costruzioni o alberi. "
            Case 2
                lbl_Cesposizione.Text = "Aree in cui la costruzione considerata è sensibilmente più bassa del circostante terreno o circondata da costruzioni o alberi più alti  "
        End Select

        calcola_neve()
    End Sub

    ''' <summary>
    ''' Roof-slope shape coefficient: 0.8 up to 30 degrees, decreasing linearly to 0 at 60, and 0
    ''' beyond that or for negative angles. At 45 degrees mu = 0.8 * 15 / 30 = 0.4; exactly 30 falls
    ''' in the first case and also gives 0.8.
    ''' </summary>
    Public Sub azioniAngolo()
        Neve.angolo = TxtToSng(txt_ang.Text)
        Select Case Neve.angolo
            Case 0 To 30
                Neve.mu = 0.8
            Case 30 To 60
                Neve.mu = 0.8 * (60 - Neve.angolo) / 30
            Case Else
                Neve.mu = 0
        End Select
        lbl_mu.Text = Format(Neve.mu, "0.00")
        calcola_neve()
    End Sub
    ''' <summary>
    ''' Assigns the snow zone from the province code and computes the ground load qsk from the
    ''' altitude, then the roof load Qneve = qsk * Ct * Ce * mu, with Ct fixed at 1. Up to 200 m qsk
    ''' is the zone's flat value; above that it grows with the square of the altitude. For example,
    ''' Zone II at 500 m gives 85 * (1 + (500 / 481)^2), about 177.
    ''' </summary>
    Public Sub calcola_neve()

        Neve.Ct = 1

        Select Case Comune.CodPro
            Case 1, 2, 4, 7, 13, 14, 16, 17, 21, 22, 24, 25, 30, 93, 96, 97, 103
                lbl_zonaNeve.Text = "Zona I - Alpina"
                If Comune.altitudine <= 200 Then
                    Neve.qsk = 150
                Else
                    Neve.qsk = 139 * (1 + (Comune.altitudine / 728) ^ 2)
                End If

            Case 3, 5, 6, 12, 15, 18, 19, 26, 33, 34, 35, 36, 37, 39, 40, 41, 42, 98, 99, 108
                lbl_zonaNeve.Text = "Zona I - Meditteranea"

                If Comune.altitudine <= 200 Then
                    Neve.qsk = 150
                Else
                    Neve.qsk = 135 * (1 + (Comune.altitudine / 602) ^ 2)
                End If
            Case 8, 9, 10, 11, 20, 23, 27, 28, 29, 31, 32, 38, 43, 44, 45, 46, 47, 48, 51, 54, 57, 60, 62, 64, 66, 67, 68, 69, 70, 71, 72, 94, 100, 109, 110
                lbl_zonaNeve.Text = "Zona II"
                If Comune.altitudine <= 200 Then
                    Neve.qsk = 100
                Else
                    Neve.qsk = 85 * (1 + (Comune.altitudine / 481) ^ 2)
                End If
            Case 49, 50, 52, 53, 55, 56, 58, 59, 61, 63, 65, 73 To 92, 95, 101, 102, 104 To 107
                lbl_zonaNeve.Text = "Zona III"
                If Comune.altitudine <= 200 Then
                    Neve.qsk = 60
                Else
                    Neve.qsk = 51 * (1 + (Comune.altitudine / 481) ^ 2)
                End If
            ' Province code 0 means no municipality is selected yet, so qsk keeps its previous
            ' value without a message.
            Case 0
            Case Else
                MessageBox.Show("Provincia non trovata")
        End Select
        lbl_qsk.Text = Format(Neve.qsk, "0")
        ' Qneve is zero until both an exposure coefficient and a roof angle have been set, since
        ' Ce and mu start at 0.
        Neve.Qneve = Neve.qsk * Neve.Ct * Neve.Ce * Neve.mu
        lbl_qneve.Text = Format(Neve.Qneve, "0")


        caricaVariabiliOut()
    End Sub

    ''' <summary>
    ''' Restores the exposure and angle controls. When a custom altitude was saved, it overwrites
    ''' Comune.altitudine, which calcolaVento also reads, and recomputes the snow load.
    ''' </summary>
    Public Sub caricaNeve(ByVal indexEsp, ByVal ang, ByVal chkAltit, ByVal altit, ByVal altitCom)
        cmb_Cesposizione.SelectedIndex = indexEsp
        txt_ang.Text = ang

        If chkAltit Then
            chk_altitudine.Checked = True
            txt_altitudine.Text = Format(altit, "0")
            Me.Comune.altitudine = altit
            calcola_neve()
        End If

    End Sub

    ''' <summary>
    ''' True when an exposure is selected and the angle is not negative; it also writes the shared
    ''' statoS field.
    ''' </summary>
    ReadOnly Property statoNeve() As Object
        Get
            statoS = True
            If Neve.indexEsposizione < 0 Then statoS = False
            If Neve.angolo < 0 Then statoS = False
            Return statoS
        End Get
    End Property

#End Region

#Region "lettura"

    ''' <summary>
    ''' Builds the hazard grid archive from Tabella.csv in the current working directory: one grid
    ''' node per line, comma separated, stored from index 1. Each line must hold an id, longitude,
    ''' latitude and then ag, Fo and Tc for the nine return periods 30 to 2475 in that order, 30
    ''' fields in all; tornaStringhe puts the first field at index 1. The array is written both as
    ''' binary and as SOAP.
    ''' </summary>
    Public Sub salvaPericolosità()

        Dim nriga As Short
        nriga = 0
        Dim myArray As String()

        ' ASCII decoding turns every non-ASCII byte into a question mark.
        Dim readCavi As New StreamReader("Tabella.csv", System.Text.Encoding.ASCII)
        Do While readCavi.Peek() <> -1
            Dim currVar As String
            currVar = readCavi.ReadLine()
            nriga += 1
            ReDim Preserve pericolosità(nriga)
            myArray = tornaStringhe(currVar)
            With Me.pericolosità(nriga)
                .id = myArray(1)
                .longitudine = TxtToSng(myArray(2))
                .latitudine = TxtToSng(myArray(3))
                .ag30 = TxtToSng(myArray(4))
                .Fo30 = TxtToSng(myArray(5))
                .Tc30 = TxtToSng(myArray(6))
                .ag50 = TxtToSng(myArray(7))
                .Fo50 = TxtToSng(myArray(8))
                .Tc50 = TxtToSng(myArray(9))
                .ag72 = TxtToSng(myArray(10))
                .Fo72 = TxtToSng(myArray(11))
                .Tc72 = TxtToSng(myArray(12))
                .ag101 = TxtToSng(myArray(13))
                .Fo101 = TxtToSng(myArray(14))
                .Tc101 = TxtToSng(myArray(15))
                .ag140 = TxtToSng(myArray(16))
                .Fo140 = TxtToSng(myArray(17))
                .Tc140 = TxtToSng(myArray(18))
                .ag201 = TxtToSng(myArray(19))
                .Fo201 = TxtToSng(myArray(20))
                .Tc201 = TxtToSng(myArray(21))
                .ag475 = TxtToSng(myArray(22))
                .Fo475 = TxtToSng(myArray(23))
                .Tc475 = TxtToSng(myArray(24))
                .ag975 = TxtToSng(myArray(25))
                .Fo975 = TxtToSng(myArray(26))
                .Tc975 = TxtToSng(myArray(27))
                .ag2475 = TxtToSng(myArray(28))
                .Fo2475 = TxtToSng(myArray(29))
                .Tc2475 = TxtToSng(myArray(30))

            End With
        Loop
        readCavi.Close()

        ' Both outputs go to the current working directory, not to Dir_risorse.
        Dim S As New FileStream("Pericolosità.VLW", FileMode.Create)
        Dim BF As New BinaryFormatter
        BF.Serialize(S, pericolosità)
        BF.AssemblyFormat = Formatters.FormatterAssemblyStyle.Simple
        S.Close()

        Dim S_soap As New FileStream("Pericolosità.VLS", FileMode.Create)
        Dim bf_soap As New SoapFormatter(Nothing, New StreamingContext(StreamingContextStates.File))
        bf_soap.Serialize(S_soap, pericolosità)
        S_soap.Close()

    End Sub

    ''' <summary>
    ''' Returns True only for text that converts to the number 1; any other number, or text that is
    ''' not numeric, gives False.
    ''' </summary>
    Public Function tornaBool(ByVal val As String) As Boolean
        Try
            If CDbl(val) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a simpler coordinate archive from comuni.csv, each line being
    ''' "name,longitude,latitude". The name runs to the first comma and the latitude is everything
    ''' after the second, so a name containing a comma would shift the fields. ASCII decoding turns
    ''' accented letters into question marks.
    ''' </summary>
    Public Sub salvaCoordinate()
        Dim nriga, r, p As Short
        nriga = 0
        Dim readCavi As New StreamReader("comuni.csv", System.Text.Encoding.ASCII)
        Do While readCavi.Peek() <> -1
            Dim currVar As String
            currVar = readCavi.ReadLine()
            nriga += 1
            ReDim Preserve coordinate(nriga)

            r = currVar.IndexOf(",")
            coordinate(nriga).località = currVar.Substring(0, r)
            p = currVar.IndexOf(",", r + 1)
            coordinate(nriga).longitudine = TxtToSng(currVar.Substring((r + 1), p - r - 1))
            coordinate(nriga).latitudine = TxtToSng(currVar.Substring((p + 1), currVar.Length - 1 - p))

        Loop
        readCavi.Close()

        Dim S As New FileStream("Coordinate.VLW", FileMode.Create)
        Dim BF As New BinaryFormatter
        BF.Serialize(S, coordinate)
        BF.AssemblyFormat = Formatters.FormatterAssemblyStyle.Simple
        S.Close()

        Dim S_soap As New FileStream("Coordinate.VLS", FileMode.Create)
        Dim bf_soap As New SoapFormatter(Nothing, New StreamingContext(StreamingContextStates.File))
        bf_soap.Serialize(S_soap, coordinate)
        S_soap.Close()
    End Sub

    ''' <summary>
    ''' Loads the archive written by salvaCoordinate from the working directory back into
    ''' coordinate.
    ''' </summary>
    Public Sub ApriFileCoordinate()

        Dim SR As New FileStream("Coordinate.VLW", FileMode.Open)
        Dim sb As New BinaryFormatter()
        Dim myObject As Object = sb.Deserialize(SR)
        coordinate = DirectCast(myObject, structCoordinate())
        SR.Close()
    End Sub
    ''' <summary>
    ''' Splits a line on commas into a 1-based array whose slot 0 is an empty string. "a,b,,c" gives
    ''' "", "a", "b", "", "c"; a trailing comma yields a final empty field; an empty line returns
    ''' only the empty slot 0.
    ''' </summary>
    Private Function tornaStringhe(ByVal s As String) As Array
        Dim stringa As String() = {""}
        Dim posizione As Short
        Dim prec_posizione As Short = 0
        Dim num As Short = 0
        Do Until posizione >= s.Length

            num += 1
            ReDim Preserve stringa(num)
            posizione = s.IndexOf(",", prec_posizione)
            If posizione = -1 Then posizione = s.Length
            stringa(num) = s.Substring(prec_posizione, posizione - prec_posizione)
            prec_posizione = posizione + 1
        Loop
        Return stringa
    End Function

#End Region

#Region "funzioni e utilities"

    ''' <summary>
    ''' Great-circle distance by the spherical law of cosines: the arc angle between the two points,
    ''' in radians, times raggioTerra. One degree of latitude along a meridian gives 0.017453 *
    ''' 6372.8, about 111.2 km. The parameter order puts latitude first.
    ''' </summary>
    Public Function DistanzaFra2PuntiTerrestri(ByVal latA As Single, ByVal longA As Single, ByVal latB As Single, ByVal longB As Single) As Single


        ' Convert degrees to radians by multiplying by PI/180  
        Dim sglresultRadiantiA As Single
        sglresultRadiantiA = latA * Math.PI / 180
        Dim sglresultRadiantiB As Single
        sglresultRadiantiB = longA * Math.PI / 180

        Dim sglresultRadiantiC As Single
        sglresultRadiantiC = latB * Math.PI / 180
        Dim sglresultRadiantiD As Single
        sglresultRadiantiD = longB * Math.PI / 180

        Dim sglDistance As Single
        sglDistance = raggioTerra * Math.Acos(Math.Sin(sglresultRadiantiA) * Math.Sin(sglresultRadiantiC) +
              Math.Cos(sglresultRadiantiA) * Math.Cos(sglresultRadiantiC) *
              Math.Cos(sglresultRadiantiB - sglresultRadiantiD))

        Return sglDistance

    End Function
#End Region


#Region "copia risorse"

#Region "carica archivi comune"
    ''' <summary>
    ''' One province row of the older spreadsheet, searched by TornaProv through CodPro.
    ''' </summary>
    <Serializable()> _
    Public Structure prov
        Dim CodPro As Short
        Dim Provincia As String
        Dim Sigla_provincia As String
        Dim CodReg As Short
        Dim Regione As String
    End Structure

    ''' <summary>
    ''' Copies the current municipality, snow, wind and seismic values into the output records read
    ''' by the Var_* properties; numbers become text through implicit conversion. QuadReticolo is a
    ''' structure, so outsisma receives a snapshot that later recalculations do not change. Each
    ''' calculation step calls this at its end.
    ''' </summary>
    Public Sub caricaVariabiliOut()
        With outgenerali
            .comune = Comune.località
            .provincia = Comune.provincia
            .regione = Comune.regione
            .latitudine = Comune.latitudine
            .longitudine = Comune.longitudine
            .altitudine = Comune.altitudine
        End With

        With outneve
            .angoloFalda = Neve.angolo
            .ceNeve = Neve.Ce
            .mu1 = Neve.mu
            .qsk = Neve.qsk
            .qneve = Neve.Qneve
            .zonaNeve = lbl_zonaNeve.Text
        End With

        With outvento
            .Vr = vento.Vr
            .tr = vento.Tr
            .zonaVento = vento.zona
            .velocitaBase = vento.Vb0
            .altitudineBase = vento.A0
            .velocitaRiferimento = vento.Vb
            .periodoRitorno = vento.Tr
            .cr = vento.cr
            .velocitaRiferimentoProgetto = vento.Vr
            .classeRugosità = vento.ClasseRugosità
            .categoriaEsposizione = vento.categoria
            .pressioneCineticaRiferimento_qb = vento.Qr
            .coeffForma_Cp = vento.cp
            .coeffDinamico_Cd = vento.cd
            .coeffEsposizione_Ce = vento.ce
            .coeffEsposizioneTopografica_Ct = vento.ct
            .pressioneVento_p = vento.pressione
            .altezzaEdificio_h = Hedi
        End With
        outsisma.Qret = Me.QuadReticolo
    End Sub


    ''' <summary>
    ''' Earlier import path. It reads municipality codes and names from one workbook until the first
    ''' row whose ISTAT code is not positive, then reads coordinates and altitude from Comuni.xls in
    ''' the same way, converting degrees, minutes and seconds to decimal degrees. It then matches
    ''' the two lists by simplified name and writes the merged archive.
    ''' </summary>
    Public Sub CaricaComuniDaExcelEsalvaInBinario2018_nonFunziaBENE()

        Dim nomeFile As String = "Elenco comuni ISTAT aggiornati 2018.xls"

        DTG.Excel.ExcelWorkbook.SetLicenseCode("YOUR-DTG-EXCEL-LICENSE-CODE")
        Dim excel As DTG.Excel.ExcelWorkbook = DTG.Excel.ExcelWorkbook.ReadXLS(Dir_supporto & nomeFile)
        Dim Worksheet As DTG.Excel.ExcelWorksheet = excel.Worksheets(0)
        Dim colCodReg As Integer = 1
        Dim colCodPro As Integer = 3
        Dim colIstat As Integer = 4
        Dim colRegione As Short = 10
        Dim colSigla As Short = 14
        Dim colComune As Short = 6
        Dim conta As Short = 0
        Dim flag As Boolean = False
        Dim righe As Long
        Dim rigainizio As Short = 2

        ' Rows are read from rigainizio downward; the loop ends at the first row whose ISTAT cell
        ' is not positive, so a gap in the sheet ends the import early.
        While Not flag
            conta = conta + 1
            righe = rigainizio + conta - 1
            Dim codReg As Short = get_cella(righe, colCodReg, Worksheet)
            Dim codPro As Short = get_cella(righe, colCodPro, Worksheet)
            Dim codIstat As Short = get_cella(righe, colIstat, Worksheet)
            If codIstat > 0 Then
                ReDim Preserve coordinate(conta)
                With coordinate(conta)
                    .CodReg = codReg
                    .CodPro = codPro
                    .CodIstat = codIstat
                    .regione = get_cella(righe, colRegione, Worksheet)
                    .provincia = get_cella(righe, colCodPro, Worksheet)
                    .ProvinciaSigla = get_cella(righe, colSigla, Worksheet)
                    .località = get_cella(righe, colComune, Worksheet)
                End With
            Else
                flag = True
            End If
        End While

        excel = Nothing

        Dim nomeComuni As String = "Comuni.xls"
        DTG.Excel.ExcelWorkbook.SetLicenseCode("YOUR-DTG-EXCEL-LICENSE-CODE")
        Dim excel2 As DTG.Excel.ExcelWorkbook = DTG.Excel.ExcelWorkbook.ReadXLS(Dir_supporto & nomeComuni)
        Dim Worksheetcomuni As DTG.Excel.ExcelWorksheet = excel2.Worksheets(1)
        colIstat = 1
        Dim colDg As Short = 4
        Dim colDm As Short = 5
        Dim colDs As Short = 6
        Dim colLg As Short = 7
        Dim colLm As Short = 8
        Dim colLs As Short = 9
        Dim colAlt As Short = 10
        colComune = 15
        rigainizio = 2
        flag = False
        conta = 0
        Dim deg1, min1, sec1, deg2, min2, sec2 As Single

        While Not flag
            conta = conta + 1
            righe = rigainizio + conta - 1
            Dim istat As Short = get_cella(righe, colIstat, Worksheetcomuni)
            If istat > 0 Then
                ReDim Preserve comuniTMP(conta)
                With comuniTMP(conta)
                    .CodIstat = istat
                    .località = get_cella(righe, colComune, Worksheetcomuni)
                    .altitudine = TxtToSng(get_cella(righe, colAlt, Worksheetcomuni))
                    deg1 = TxtToSng(get_cella(righe, colDg, Worksheetcomuni))
                    min1 = TxtToSng(get_cella(righe, colDm, Worksheetcomuni)) / 60
                    sec1 = TxtToSng(get_cella(righe, colDs, Worksheetcomuni)) / 3600
                    ' Decimal degrees = degrees + minutes / 60 + seconds / 3600; e.g. 41° 54' 36"
                    ' gives 41 + 0.9 + 0.01 = 41.91.
                    .latitudine = deg1 + min1 + sec1
                    deg2 = TxtToSng(get_cella(righe, colLg, Worksheetcomuni))
                    min2 = TxtToSng(get_cella(righe, colLm, Worksheetcomuni)) / 60
                    sec2 = TxtToSng(get_cella(righe, colLs, Worksheetcomuni)) / 3600
                    .longitudine = deg2 + min2 + sec2
                End With
            Else
                flag = True
            End If
        End While

        excel2 = Nothing

        Dim nomi(comuniTMP.Length) As String
        Dim nomi3(comuniTMP.Length) As String
        Dim nomi4(comuniTMP.Length) As String
        Dim nomi5(comuniTMP.Length) As String
        Dim nomi6(comuniTMP.Length) As String
        Dim nomi7(comuniTMP.Length) As String
        Dim nomi8(comuniTMP.Length) As String
        Dim nomi9(comuniTMP.Length) As String

        ' Precomputes simplified names and their 3 to 9 character prefixes, so each archive name
        ' can be matched exactly or, failing that, by a prefix that occurs only once.
        For conta = 1 To comuniTMP.Length - 1
            nomi(conta) = semplificaNome(comuniTMP(conta).località)
            If Not nomi(conta).Length < 3 Then nomi3(conta) = nomi(conta).Substring(0, 3)
            If Not nomi(conta).Length < 4 Then nomi4(conta) = nomi(conta).Substring(0, 4)
            If Not nomi(conta).Length < 5 Then nomi5(conta) = nomi(conta).Substring(0, 5)
            If Not nomi(conta).Length < 6 Then nomi6(conta) = nomi(conta).Substring(0, 6)
            If Not nomi(conta).Length < 7 Then nomi7(conta) = nomi(conta).Substring(0, 7)
            If Not nomi(conta).Length < 8 Then nomi8(conta) = nomi(conta).Substring(0, 8)
            If Not nomi(conta).Length < 9 Then nomi9(conta) = nomi(conta).Substring(0, 9)
        Next

        For conta = 1 To coordinate.Length - 1
            Dim nome As String = semplificaNome(coordinate(conta).località)
            ' In this loop, only an exact simplified-name match copies altitude and coordinates.
            Dim indice As Short = Array.IndexOf(nomi, nome)
            If indice = -1 Then
                If Not nome.Length < 3 Then
                    Dim primo As Short = Array.IndexOf(nomi3, nome.Substring(0, 3))
                    Dim ultimo As Short = Array.LastIndexOf(nomi3, nome.Substring(0, 3))
                    If primo = ultimo Then indice = primo
                End If
                If Not nome.Length < 4 Then
                    Dim primo As Short = Array.IndexOf(nomi4, nome.Substring(0, 4))
                    Dim ultimo As Short = Array.LastIndexOf(nomi4, nome.Substring(0, 4))
                    If primo = ultimo Then indice = primo
                End If
                If Not nome.Length < 5 Then
                    Dim primo As Short = Array.IndexOf(nomi5, nome.Substring(0, 5))
                    Dim ultimo As Short = Array.LastIndexOf(nomi5, nome.Substring(0, 5))
                    If primo = ultimo Then indice = primo
                End If
                If Not nome.Length < 6 Then
                    Dim primo As Short = Array.IndexOf(nomi6, nome.Substring(0, 6))
                    Dim ultimo As Short = Array.LastIndexOf(nomi6, nome.Substring(0, 6))
                    If primo = ultimo Then indice = primo
                End If
                If Not nome.Length < 7 Then
                    Dim primo As Short = Array.IndexOf(nomi7, nome.Substring(0, 7))
                    Dim ultimo As Short = Array.LastIndexOf(nomi7, nome.Substring(0, 7))
                    If primo = ultimo Then indice = primo
                End If
            Else
                coordinate(conta).altitudine = comuniTMP(indice).altitudine
                coordinate(conta).latitudine = comuniTMP(indice).latitudine
                coordinate(conta).longitudine = comuniTMP(indice).longitudine
            End If
        Next

        Dim SW4 As New FileStream(Dir_supporto & "Coordinate assemblate 2018.VLW", FileMode.Create)
        Dim BF1 As New BinaryFormatter
        BF1.Serialize(SW4, coordinate)
        SW4.Close()


        MessageBox.Show("FATTO!")

    End Sub

    ''' <summary>
    ''' Step 1 of the current import. It reads municipalities, their coordinates and the provinces
    ''' from three workbooks under Dir_dati; each is read from row 2 until the key column is empty
    ''' or not positive. It then merges them by province initials and ISTAT code into coordinate and
    ''' writes the first intermediate archive. Altitude is not filled here; CompletaArchivio1con2
    ''' adds it.
    ''' </summary>
    Public Sub CaricaComuniDaExcelEsalvaInBinario2018()

        '1 CARICARE FILE Italy_cities
        Dim Italy_cities As String = "italy_cities.xlsx"

        DTG.Excel.ExcelWorkbook.SetLicenseCode("YOUR-DTG-EXCEL-LICENSE-CODE")
        Dim city As DTG.Excel.ExcelWorkbook = DTG.Excel.ExcelWorkbook.ReadXLSX(Dir_dati & Italy_cities)
        Dim Worksheetcities As DTG.Excel.ExcelWorksheet = city.Worksheets(0)
        Dim NomeColKey As Integer = 1
        Dim NomeCollocomune As Short = 2
        Dim NomeColRegione As Short = 3
        Dim NomeColSigProv As Short = 4

        Dim citiesTMP() As fileCities
        Dim codistat As Single
        Dim conta As Short = 0
        Dim flag As Boolean = False
        Dim cnt_comune As Long
        Dim rigainizio As Short = 2
        Dim chiave As Single
        Dim conchiave As String


        While Not flag
            conta += 1
            cnt_comune = rigainizio + conta - 1
            chiave = TxtToSng(get_cella(cnt_comune, NomeColKey, Worksheetcities))
            conchiave = TxtToSng(get_cella(cnt_comune, NomeColKey, Worksheetcities))
            If chiave > 0 Then
                ReDim Preserve citiesTMP(conta)
                With citiesTMP(conta)
                    .codIstat = chiave
                    ' The key's last three digits are the municipality code and the leading digits
                    ' the province code: a key of 58091 gives codCom 91 and CodPro 58.
                    .codCom = TxtToSng(conchiave.Substring(conchiave.Length - 3, 3))
                    .CodPro = TxtToSng(conchiave.Substring(0, conchiave.Length - 3))
                    .località = (get_cella(cnt_comune, NomeCollocomune, Worksheetcities))
                    .regione = get_cella(cnt_comune, NomeColRegione, Worksheetcities)

                    .siglaProvincia = (get_cella(cnt_comune, NomeColSigProv, Worksheetcities))
                End With

            Else
                flag = True
            End If
        End While

        city = Nothing
        '2. CARICARE FILE GEO
        Dim italy_geo As String
        italy_geo = "italy_geo.xlsx"

        DTG.Excel.ExcelWorkbook.SetLicenseCode("YOUR-DTG-EXCEL-LICENSE-CODE")
        Dim GEOworkbook As DTG.Excel.ExcelWorkbook = DTG.Excel.ExcelWorkbook.ReadXLSX(Dir_dati & italy_geo)
        Dim WorksheetGEO As DTG.Excel.ExcelWorksheet = GEOworkbook.Worksheets(0)
        NomeColKey = 1
        NomeCollocomune = 2
        Dim NomeCollongit As Short = 3
        Dim NomeCollat As Short = 4

        Dim Geo() As fileGEO
        rigainizio = 2
        flag = False
        conta = 0


        While Not flag
            conta = conta + 1
            cnt_comune = rigainizio + conta - 1
            codistat = TxtToSng(get_cella(cnt_comune, NomeColKey, WorksheetGEO))
            If codistat > 0 Then
                ReDim Preserve Geo(conta)
                With Geo(conta)
                    .codIstat = codistat
                    .località = get_cella(cnt_comune, NomeCollocomune, WorksheetGEO)
                    .latitudine = TxtToSng(get_cella(cnt_comune, NomeCollat, WorksheetGEO))
                    .longitudine = TxtToSng(get_cella(cnt_comune, NomeCollongit, WorksheetGEO))
                End With
            Else
                flag = True
            End If
        End While

        GEOworkbook = Nothing

        '3. FILE PROVINCE
        Dim italy_provincies As String
        italy_provincies = "italy_provincies.xlsx"

        DTG.Excel.ExcelWorkbook.SetLicenseCode("YOUR-DTG-EXCEL-LICENSE-CODE")
        Dim provincyworkbook As DTG.Excel.ExcelWorkbook = DTG.Excel.ExcelWorkbook.ReadXLSX(Dir_dati & italy_provincies)
        Dim WorksheetProvinces As DTG.Excel.ExcelWorksheet = provincyworkbook.Worksheets(0)
        Dim NomeColSigla As Short = 1
        Dim NomeColNome As Short = 2
        Dim NomeColCodReg As Short = 6
        Dim province() As fileProvincies
        rigainizio = 2
        flag = False
        conta = 0
        Dim sigla As String


        While Not flag

            conta = conta + 1
            cnt_comune = rigainizio + conta - 1
            ' The province table ends at the first row with empty initials.
            sigla = get_cella(cnt_comune, NomeColSigla, WorksheetProvinces)
            If Not sigla = "" Then
                ReDim Preserve province(conta)
                With province(conta)
                    .CodReg = TxtToSng(get_cella(cnt_comune, NomeColCodReg, WorksheetProvinces))
                    .siglaProvincia = sigla
                    .provincia = get_cella(cnt_comune, NomeColNome, WorksheetProvinces)
                End With
            Else
                flag = True
            End If
        End While

        provincyworkbook = Nothing

        '4 MERGIARE INFORMAZIONI IN STRUTTURA FINALE DEI COMUNI E SALVARE RISULTATO NEL FILE COORDINATE.VLW

        'aggiornare le informazioni al 2018
        For conta = 1 To citiesTMP.Length - 1
            ' Each municipality takes its province name and region code from the row whose
            ' initials match, and its coordinates from the geographic row with the same ISTAT
            ' code.
            ReDim Preserve coordinate(conta)
            coordinate(conta).CodIstat = citiesTMP(conta).codIstat
            coordinate(conta).CodPro = citiesTMP(conta).CodPro
            coordinate(conta).località = citiesTMP(conta).località
            coordinate(conta).regione = citiesTMP(conta).regione
            coordinate(conta).ProvinciaSigla = citiesTMP(conta).siglaProvincia
            Dim posprov As Short = TornaProvincia(coordinate(conta).ProvinciaSigla, province)
            coordinate(conta).provincia = province(posprov).provincia
            coordinate(conta).CodReg = province(posprov).CodReg

            Dim posCoord As Short = TornaCoordinate(coordinate(conta).CodIstat, Geo)
            coordinate(conta).latitudine = Geo(posCoord).latitudine
            coordinate(conta).longitudine = Geo(posCoord).longitudine

        Next

        ' The intermediate file is read back by CompletaArchivio1con2 under exactly this name.
        Dim SW3 As New FileStream(Dir_dati & "Coordinate assemblate 2018 1° step.VLW", FileMode.Create)
        Dim BF1 As New BinaryFormatter
        BF1.Serialize(SW3, coordinate)
        SW3.Close()

    End Sub
    ''' <summary>
    ''' Step 2 of the import. It reads names, altitude and degree-minute-second coordinates from the
    ''' second sheet of Comuni.xls, starting at row 1, until the ISTAT column is not positive. It
    ''' converts the coordinates to decimal degrees and writes the second intermediate archive.
    ''' </summary>
    Public Sub caricaArchivio2()

        Dim nomeComuni As String = "Comuni.xls"

        DTG.Excel.ExcelWorkbook.SetLicenseCode("YOUR-DTG-EXCEL-LICENSE-CODE")
        Dim excel As DTG.Excel.ExcelWorkbook = DTG.Excel.ExcelWorkbook.ReadXLS(Dir_dati & nomeComuni)
        Dim Worksheetcomuni As DTG.Excel.ExcelWorksheet = excel.Worksheets(1)
        Dim NomeColIstat As Short = 1
        Dim colDg As Short = 4
        Dim colDm As Short = 5
        Dim colDs As Short = 6
        Dim colLg As Short = 7
        Dim colLm As Short = 8
        Dim colLs As Short = 9
        Dim colAlt As Short = 10
        Dim NomeCollocomune As Short = 15

        Dim rigainizio As Short = 1
        Dim flag As Boolean = False
        Dim conta As Short = 0
        Dim righe As Short

        While Not flag
            conta = conta + 1
            righe = rigainizio + conta - 1
            Dim chiave As Short = get_cella(righe, NomeColIstat, Worksheetcomuni)

            If chiave > 0 Then
                ReDim Preserve comuniTMP(conta)
                With comuniTMP(conta)
                    .località = (get_cella(righe, NomeCollocomune, Worksheetcomuni))
                    .altitudine = TxtToSng(get_cella(righe, colAlt, Worksheetcomuni))
                    .latitudine = TxtToSng(get_cella(righe, colDg, Worksheetcomuni)) + TxtToSng(get_cella(righe, colDm, Worksheetcomuni)) / 60 + TxtToSng(get_cella(righe, colDs, Worksheetcomuni)) / 3600
                    .longitudine = TxtToSng(get_cella(righe, colLg, Worksheetcomuni)) + TxtToSng(get_cella(righe, colLm, Worksheetcomuni)) / 60 + TxtToSng(get_cella(righe, colLs, Worksheetcomuni)) / 3600
                End With

            Else
                flag = True
            End If
        End While

        excel = Nothing

        Dim SW3 As New FileStream(Dir_dati & "Coordinate assemblate 2018 2° step.VLW", FileMode.Create)
        Dim BF1 As New BinaryFormatter
        BF1.Serialize(SW3, comuniTMP)
        SW3.Close()

        MessageBox.Show("FATTO!")
    End Sub
    ''' <summary>
    ''' Step 3. It reloads both intermediate archives and gives each step 1 municipality an altitude
    ''' from step 2, matching first by simplified name and otherwise by identical coordinates
    ''' rounded to four decimals. Names matched neither way are appended to the "nomi mancanti" text
    ''' file. The completed archive is written under Dir_supporto with the file name
    ''' caricaArchiviComuni opens.
    ''' </summary>
    Public Sub CompletaArchivio1con2()


        Dim SR As New FileStream(Dir_dati & "Coordinate assemblate 2018 1° step.VLW", FileMode.Open, FileAccess.Read)
        Dim sb As New BinaryFormatter()
        Dim myObject As Object = sb.Deserialize(SR)
        coordinate = DirectCast(myObject, structCoordinate())
        SR.Close()

        Dim nomicomuni(coordinate.Length - 1) As String
        Dim longicomuni(coordinate.Length - 1) As Single
        Dim latcomuni(coordinate.Length - 1) As Single
        For i As Integer = 1 To coordinate.Length - 1
            nomicomuni(i) = coordinate(i).località
            ' Rounding both sides to four decimals lets coordinates from the two sources compare
            ' equal despite Single precision noise.
            longicomuni(i) = Math.Round(coordinate(i).longitudine, 4)
            latcomuni(i) = Math.Round(coordinate(i).latitudine, 4)
        Next

        Dim SR2 As New FileStream(Dir_dati & "Coordinate assemblate 2018 2° step.VLW", FileMode.Open, FileAccess.Read)
        Dim sb1 As New BinaryFormatter()
        Dim myObject1 As Object = sb1.Deserialize(SR2)
        coordinateTMP = DirectCast(myObject1, structCoordinate())
        SR2.Close()

        Dim nomicomuniTMP(coordinateTMP.Length - 1) As String
        Dim longicomuniTMP(coordinateTMP.Length - 1) As Single
        Dim latcomuniTMP(coordinateTMP.Length - 1) As Single
        Dim altitcomuniTMP(coordinateTMP.Length - 1) As Single
        For i As Integer = 1 To coordinateTMP.Length - 1
            ' Only the step 2 names are simplified here; the step 1 name is simplified at
            ' comparison time, so both sides go through semplificaNome.
            nomicomuniTMP(i) = semplificaNome(coordinateTMP(i).località)
            longicomuniTMP(i) = Math.Round(coordinateTMP(i).longitudine, 4)
            latcomuniTMP(i) = Math.Round(coordinateTMP(i).latitudine, 4)
            altitcomuniTMP(i) = coordinateTMP(i).altitudine
        Next

        Dim ComuniMancanti As New List(Of String)
        Dim Nomerifer As String
        Dim IndexNomeFile1 As Short
        Dim trovato As Boolean
        Dim IndexNomeGeoF98 As Short

        For i As Integer = 1 To nomicomuni.Length - 1
            Nomerifer = semplificaNome(nomicomuni(i))
            IndexNomeFile1 = Array.IndexOf(nomicomuniTMP, Nomerifer)
            If IndexNomeFile1 = -1 Then
                trovato = False
                IndexNomeGeoF98 = 0
                ' Scans successive entries with the same latitude, each time starting after the
                ' previous hit; the first search starts at 1, skipping slot 0. It stops at the
                ' first entry whose longitude also matches, or when no further latitude match
                ' exists.
                Do
                    IndexNomeGeoF98 = Array.IndexOf(latcomuniTMP, latcomuni(i), IndexNomeGeoF98 + 1)
                    If IndexNomeGeoF98 > 0 Then
                        If longicomuniTMP(IndexNomeGeoF98) = longicomuni(i) Then trovato = True
                    Else
                        Exit Do
                    End If
                Loop Until trovato
                If trovato Then
                    'condizione ok aggiunge l'altitudine
                    coordinate(i).altitudine = altitcomuniTMP(IndexNomeGeoF98)
                Else
                    ComuniMancanti.Add(Nomerifer)
                End If
            Else
                coordinate(i).altitudine = altitcomuniTMP(IndexNomeFile1)

            End If
        Next

        ' The file is opened in append mode, so repeated runs accumulate their lists.
        Dim SW2 As New StreamWriter(Dir_dati & "nomi mancanti", True)
        For i As Integer = 0 To ComuniMancanti.Count - 1
            SW2.WriteLine(ComuniMancanti(i))
        Next
        SW2.Close()

        Dim SW4 As New FileStream(Dir_supporto & "Coordinate assemblate 2018.VLW", FileMode.Create)
        Dim BF1 As New BinaryFormatter
        BF1.Serialize(SW4, coordinate)
        SW4.Close()


        MessageBox.Show("FATTO!")
    End Sub


    ''' <summary>
    ''' Row of the geographic workbook, looked up by ISTAT code in TornaCoordinate.
    ''' </summary>
    Public Structure fileGEO
        Dim codIstat As Single
        Dim località As String
        Dim longitudine As Single
        Dim latitudine As Single
    End Structure

    ''' <summary>
    ''' Row of the provinces workbook, looked up by initials in TornaProvincia.
    ''' </summary>
    Public Structure fileProvincies
        Dim siglaProvincia As String
        Dim provincia As String
        Dim CodReg As Short
    End Structure

    ''' <summary>
    ''' Row of the municipalities workbook before merging; codCom and CodPro are split from the
    ''' ISTAT key.
    ''' </summary>
    Public Structure fileCities
        Dim codIstat As Single
        Dim codCom As Single
        Dim CodPro As Short
        Dim località As String
        Dim regione As String
        Dim siglaProvincia As String
    End Structure

#End Region


    ''' <summary>
    ''' Normalizes a municipality name for matching: trims it, lower-cases it, maps accented vowels
    ''' to plain ones, turns apostrophes and hyphens into spaces, and replaces every other character
    ''' outside a–z and space with a space. "Sant'Angelo" becomes "sant angelo" and "Forlì-Cesena"
    ''' becomes "forli cesena". The length never changes, so runs of spaces are not collapsed.
    ''' </summary>
    Public Function semplificaNome(ByVal nome As String)
        Dim smp As String = LCase(nome.Trim.Normalize)
        Dim char_matrix = smp.ToCharArray
        Dim conca As String = ""
        For i = 0 To char_matrix.Length - 1
            Select Case char_matrix(i)
                Case "è"c, "é"c
                    char_matrix(i) = "e"c
                Case "ì"c
                    char_matrix(i) = "i"c
                Case "à"c
                    char_matrix(i) = "a"c
                Case "ò"c
                    char_matrix(i) = "o"c
                Case "ù"c
                    char_matrix(i) = "u"c
                Case "'"c, "-"c
                    char_matrix(i) = " "c

            End Select
            ' Asc gives the code in the system code page, so letters not mapped above, digits and
            ' punctuation all fall into Case Else.
            Select Case Asc(char_matrix(i))
                Case 32 'space
                Case 97 To 122 'az
                Case Else
                    char_matrix(i) = " "c
            End Select
            conca &= char_matrix(i)
        Next


        Return conca
    End Function

#End Region

#Region "OUTPUT"

    ''' <summary>
    ''' Last snapshot produced by caricaVariabiliOut; the properties below return copies of these
    ''' structures.
    ''' </summary>
    Private outgenerali As stroutGenerale
    Private outneve As stroutNeve
    Private outvento As stroutVento
    Private outsisma As stroutSisma

    Public ReadOnly Property Var_generali As stroutGenerale
        Get
            Return outgenerali
        End Get
    End Property
    Public ReadOnly Property Ver_neve As stroutNeve
        Get
            Return outneve
        End Get
    End Property
    Public ReadOnly Property Var_vento As stroutVento
        Get
            Return outvento
        End Get
    End Property
    Public ReadOnly Property Var_sisma As stroutSisma
        Get
            Return outsisma
        End Get
    End Property

#End Region


#Region "caricadaexcel"
    ''' <summary>
    ''' Step 0 builds the final archive straight from the older spreadsheets. It first reads the
    ''' province table until a row with province code 0. It then reads each municipality's region,
    ''' province and ISTAT codes, name, altitude and coordinates from Comuni.xls, taking the
    ''' province and region names from the table via TornaProv. Finally it writes the archive that
    ''' caricaArchiviComuni opens.
    ''' </summary>
    Public Sub CaricaComuniDaExcelEsalvaInBinario()
        Dim nomeFile As String = "ripartizioni_regioni_province_0.xls"

        DTG.Excel.ExcelWorkbook.SetLicenseCode("YOUR-DTG-EXCEL-LICENSE-CODE")
        Dim excel As DTG.Excel.ExcelWorkbook = DTG.Excel.ExcelWorkbook.ReadXLS(Dir_supporto & nomeFile)
        Dim Worksheet As DTG.Excel.ExcelWorksheet = excel.Worksheets(0)
        Dim cnt_comune As Long
        Dim col_CodPro As Short = 9
        Dim col_Provincia As Short = 11
        Dim col_sigla_provincia As Short = 12
        Dim col_CodReg As Short = 5
        Dim col_Regione As Short = 7

        Dim myArray() As prov
        Dim righe As Long
        Dim rigainizio As Short = 2
        Dim flag As Boolean = False

        cnt_comune = 0
        While Not flag

            cnt_comune = cnt_comune + 1
            righe = rigainizio + cnt_comune - 1
            ReDim Preserve myArray(cnt_comune)
            With myArray(cnt_comune)
                .CodPro = get_cella(righe, col_CodPro, Worksheet)
                .Provincia = get_cella(righe, col_Provincia, Worksheet)
                .Sigla_provincia = get_cella(righe, col_sigla_provincia, Worksheet)
                .CodReg = get_cella(righe, col_CodReg, Worksheet)
                .Regione = get_cella(righe, col_Regione, Worksheet)

                ' The stop test runs after the row is stored, so the terminating row with code 0
                ' remains as the last element of myArray.
                If .CodPro = 0 Then flag = True
            End With

        End While

        excel = Nothing

        Dim nomeiComuni As String = "Comuni.xls"

        DTG.Excel.ExcelWorkbook.SetLicenseCode("YOUR-DTG-EXCEL-LICENSE-CODE")
        Dim excel1 As DTG.Excel.ExcelWorkbook = DTG.Excel.ExcelWorkbook.ReadXLS(Dir_supporto & nomeiComuni)
        Dim Worksheetcomuni As DTG.Excel.ExcelWorksheet = excel1.Worksheets(1)
        Dim col_REG, col_PRO, col_ISTAT As Integer
        Dim col_DG, col_DM, col_DS, col_LG, col_LM, col_LS, col_ALTITUDINE, col_NOME As Short
        col_REG = 1 : col_PRO = 2 : col_ISTAT = 3
        col_DG = 4 : col_DM = 5 : col_DS = 6 : col_LG = 7 : col_LM = 8 : col_LS = 9 : col_ALTITUDINE = 10 : col_NOME = 15

        rigainizio = 2
        flag = False
        cnt_comune = 0

        While Not flag

            cnt_comune = cnt_comune + 1
            righe = rigainizio + cnt_comune - 1

            Dim CodReg As Short = get_cella(righe, col_REG, Worksheetcomuni)
            Dim CodPro As Short = get_cella(righe, col_PRO, Worksheetcomuni)
            Dim CodIstat As Short = get_cella(righe, col_ISTAT, Worksheetcomuni)

            If CodIstat > 0 Then
                ReDim Preserve coordinate(cnt_comune)

                With coordinate(cnt_comune)
                    .CodReg = CodReg
                    .CodPro = CodPro
                    .CodIstat = CodIstat

                    ' A province code missing from the table makes TornaProv return 0, so the
                    ' names come from the empty slot 0.
                    Dim pos_regione As Short = TornaProv(.CodPro, myArray)
                    .regione = myArray(pos_regione).Regione
                    .provincia = myArray(pos_regione).Provincia
                    .ProvinciaSigla = myArray(pos_regione).Sigla_provincia

                    .località = get_cella(righe, col_NOME, Worksheetcomuni)
                    .altitudine = TxtToSng(get_cella(righe, col_ALTITUDINE, Worksheetcomuni))

                    Dim deg1 As Single = TxtToSng(get_cella(righe, col_DG, Worksheetcomuni))
                    Dim min1 As Single = TxtToSng(get_cella(righe, col_DM, Worksheetcomuni)) / 60
                    Dim sec1 As Single = TxtToSng(get_cella(righe, col_DS, Worksheetcomuni)) / 3600
                    .latitudine = deg1 + min1 + sec1

                    Dim deg2 As Single = TxtToSng(get_cella(righe, col_LG, Worksheetcomuni))
                    Dim min2 As Single = TxtToSng(get_cella(righe, col_LM, Worksheetcomuni)) / 60
                    Dim sec2 As Single = TxtToSng(get_cella(righe, col_LS, Worksheetcomuni)) / 3600
                    ' Longitude uses the same degrees + minutes / 60 + seconds / 3600 conversion
                    ' as latitude.
                    .longitudine = deg2 + min2 + sec2
                End With

            Else
                flag = True
            End If

        End While

        excel1 = Nothing

        Dim SW4 As New FileStream(Dir_supporto & "Coordinate assemblate 2018.VLW", FileMode.Create)
        Dim BF1 As New BinaryFormatter
        BF1.Serialize(SW4, coordinate)
        SW4.Close()


        MessageBox.Show("FATTO!")
    End Sub
#End Region

#Region "strutture"

    ''' <summary>
    ''' Exposure categories. X marks a combination of zone, roughness and terrain that is not
    ''' provided for; it triggers a message and sets no constants.
    ''' </summary>
    <Serializable()> _
    Public Enum ClCategoria As Integer
        X = 0
        I = 1
        II = 2
        III = 3
        IV = 4
        V = 5
    End Enum

    ''' <summary>
    ''' Values match the roughness combo index, so azioni_rugosità can assign the index directly.
    ''' </summary>
    <Serializable()> _
    Public Enum ClRugosità As Integer
        A = 0
        B = 1
        C = 2
        D = 3
    End Enum

    ''' <summary>
    ''' Limit-state selector for the Se and Se_q1 properties.
    ''' </summary>
    Public Enum stato As Integer
        SLO = 0
        SLD = 1
        SLV = 2
        SLC = 3
    End Enum

    ''' <summary>
    ''' Text snapshot of the municipality for output.
    ''' </summary>
    <Serializable()> _
    Public Structure stroutGenerale
        Dim comune As String
        Dim provincia As String
        Dim regione As String
        Dim latitudine As String
        Dim longitudine As String
        Dim altitudine As String
    End Structure

    <Serializable()> _
    Public Structure stroutNeve
        Dim zonaNeve As String
        Dim ceNeve As String
        Dim qsk As String
        Dim angoloFalda As String
        Dim mu1 As String
        Dim qneve As String
    End Structure

    ''' <summary>
    ''' Seismic output; caricaVariabiliOut fills only Qret, with a copy of the whole working record.
    ''' </summary>
    <Serializable()> _
    Public Structure stroutSisma
        Dim zonaNeve As String
        Dim ceNeve As String
        Dim qsk As String
        Dim angoloFalda As String
        Dim mu1 As String
        Dim qneve As String
        Dim Qret As structQuadReticolo
    End Structure

    <Serializable()> _
    Public Structure stroutVento
        Dim zonaVento As String
        Dim velocitaBase As String
        Dim altitudineBase As String
        Dim velocitaRiferimento As String
        Dim velocitaRiferimentoProgetto As String
        Dim periodoRitorno As String
        Dim cr As String
        Dim tr As String
        Dim Vr As String
        Dim classeRugosità As String
        Dim categoriaEsposizione As String
        Dim pressioneCineticaRiferimento_qb As String
        Dim coeffForma_Cp As String
        Dim coeffDinamico_Cd As String
        Dim coeffEsposizione_Ce As String
        Dim coeffEsposizioneTopografica_Ct As String
        Dim altezzaEdificio_h As String
        Dim pressioneVento_p As String
    End Structure

    ''' <summary>
    ''' One municipality as stored in the binary archive; field names and types must stay unchanged
    ''' for existing archive files to deserialize.
    ''' </summary>
    <Serializable()> _
    Public Structure structCoordinate
        Dim CodIstat As Single
        Dim località As String
        Dim longitudine As Single
        Dim latitudine As Single
        Dim altitudine As Single
        Dim CodReg As Short
        Dim regione As String
        Dim CodPro As Short
        Dim provincia As String
        Dim ProvinciaSigla As String
    End Structure

    <Serializable()> _
    Public Structure structNeve
        Dim zona As Short
        Dim qsk As Single
        Dim Ce As Single
        Dim Ct As Single
        Dim indexEsposizione As Short
        Dim angolo As Single
        Dim mu As Single
        Dim Qneve As Single
    End Structure

    ''' <summary>
    ''' One hazard grid node: its position plus ag, Fo and Tc for each of the nine return periods
    ''' that bracket the interpolation in CalcolaParametriSisma. The field order matches the column
    ''' order salvaPericolosità reads.
    ''' </summary>
    <Serializable()> _
    Public Structure structPericolosità
        Dim id As String
        Dim longitudine As Single
        Dim latitudine As Single
        Dim ag30 As Single
        Dim Fo30 As Single
        Dim Tc30 As Single
        Dim ag50 As Single
        Dim Fo50 As Single
        Dim Tc50 As Single
        Dim ag72 As Single
        Dim Fo72 As Single
        Dim Tc72 As Single
        Dim ag101 As Single
        Dim Fo101 As Single
        Dim Tc101 As Single
        Dim ag140 As Single
        Dim Fo140 As Single
        Dim Tc140 As Single
        Dim ag201 As Single
        Dim Fo201 As Single
        Dim Tc201 As Single
        Dim ag475 As Single
        Dim Fo475 As Single
        Dim Tc475 As Single
        Dim ag975 As Single
        Dim Fo975 As Single
        Dim Tc975 As Single
        Dim ag2475 As Single
        Dim Fo2475 As Single
        Dim Tc2475 As Single
    End Structure

    ''' <summary>
    ''' All per-site seismic values, one field per limit state: interpolated ag, Fo and Tc*, return
    ''' periods, soil and topography factors, corner periods, amplification and the two spectral
    ''' values at T1.
    ''' </summary>
    <Serializable()> _
    Public Structure structPericolositàPunto
        Dim longitudine As Single
        Dim latitudine As Single
        Dim ag_SLO As Single
        Dim Fo_SLO As Single
        Dim Tcò_SLO As Single
        Dim ag_SLD As Single
        Dim Fo_SLD As Single
        Dim Tcò_SLD As Single
        Dim ag_SLV As Single
        Dim Fo_SLV As Single
        Dim Tcò_SLV As Single
        Dim ag_SLC As Single
        Dim Fo_SLC As Single
        Dim Tcò_SLC As Single
        ''' <summary>
        ''' Exceedance probabilities in percent: the same figures as the first column of
        ''' compilaTabella and the probabilities in the return-period formulas.
        ''' </summary>
        Public Const PvnSLO As Single = 81
        Public Const PvnSLD As Single = 63
        Public Const PvnSLV As Single = 10
        Public Const PvnSLC As Single = 5
        Dim TrSLO As Single
        Dim TrSLD As Single
        Dim TrSLV As Single
        Dim TrSLC As Single
        Dim cc_SLO As Single
        Dim cc_SLD As Single
        Dim cc_SLV As Single
        Dim cc_SLC As Single
        Dim ss_SLO As Single
        Dim ss_SLD As Single
        Dim ss_SLV As Single
        Dim ss_SLC As Single
        Dim st_SLO As Single
        Dim st_SLD As Single
        Dim st_SLV As Single
        Dim st_SLC As Single
        Dim Tb_SLO As Single
        Dim Tb_SLD As Single
        Dim Tb_SLV As Single
        Dim Tb_SLC As Single
        Dim Tc_SLO As Single
        Dim Tc_SLD As Single
        Dim Tc_SLV As Single
        Dim Tc_SLC As Single
        Dim Td_SLO As Single
        Dim Td_SLD As Single
        Dim Td_SLV As Single
        Dim Td_SLC As Single
        Dim S_SLO As Single
        Dim S_SLD As Single
        Dim S_SLV As Single
        Dim S_SLC As Single
        Dim T1 As Single
        Dim Se_SLO As Single
        Dim Se_SLD As Single
        Dim Se_SLV As Single
        Dim Se_SLC As Single
        Dim Se_SLO_q1 As Single
        Dim Se_SLD_q1 As Single
        Dim Se_SLV_q1 As Single
        Dim Se_SLC_q1 As Single
    End Structure

    ''' <summary>
    ''' Four corner nodes (p1 west-south, p2 east-south, p3 west-north, p4 east-north of the site)
    ''' with their grid indices and their distances in kilometres, plus the user's selections and
    ''' the computed punto.
    ''' </summary>
    <Serializable()> _
    Public Structure structQuadReticolo
        Dim p1_index As Short
        Dim p1 As structPericolosità
        Dim p1_dist As Single
        Dim p2_index As Short
        Dim p2 As structPericolosità
        Dim p2_dist As Single
        Dim p3_index As Short
        Dim p3 As structPericolosità
        Dim p3_dist As Single
        Dim p4_index As Short
        Dim p4 As structPericolosità
        Dim p4_dist As Single
        Dim IndexTipoCostruzione As Short
        Dim IndexClasseEdificio As Short
        Dim IndexTipoSuolo As Short
        Dim IndexCatTopog As Short
        Dim TextComune As String
        Dim ClasseEdificioTxt As String
        Dim punto As structPericolositàPunto
        Dim TipoCostruzione As String
        Dim VitaNominale As Short
        Dim PeriodoRiferimento As Short
        Dim coefficenteDuso As Single
    End Structure

    ''' <summary>
    ''' Wind state: zone constants, return period and factors, roughness and exposure constants,
    ''' coefficients and the final pressure.
    ''' </summary>
    <Serializable()> _
    Public Structure structVento
        Dim zona As Short
        Dim Vb0 As Single
        Dim ca As Single
        Dim A0 As Single
        Dim Ks As Single
        Dim Vr As Single
        Dim Vb As Single
        Dim Tr As Short
        Dim cr As Single
        Dim Qr As Single
        Dim ClasseRugosità As ClRugosità
        Dim esposizione As ClCategoria
        Dim categoria As Short
        Dim kr As Single
        Dim z0 As Single
        Dim zmin As Single
        Dim ct As Single
        Dim ce As Single
        Dim cp As Single
        Dim cd As Single
        Dim pressione As Single
        Dim index_rugosità As Short
    End Structure

    ''' <summary>
    ''' Soil categories decoded from the combo text, used to pick the stratigraphic formulas.
    ''' </summary>
    <Serializable()> _
    Public Enum suoli As Integer
        A = 0
        B = 1
        C = 2
        D = 3
        E = 4
    End Enum

    ''' <summary>
    ''' Topography categories decoded from the combo text; AzioniTopografia maps them to st.
    ''' </summary>
    <Serializable()> _
    Public Enum topografie As Integer
        T1 = 0
        T2 = 1
        T3 = 2
        T4 = 3
    End Enum

#End Region

End Class
