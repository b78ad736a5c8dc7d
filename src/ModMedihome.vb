''' <summary>
''' Holds shared state, row-to-structure mappers and small lookups for the stbatch, snbatch,
''' snbatchlist and snbatchmoney tables, plus connection setup and an INI reader. DBCONLOAD opens a
''' connection and then calls pelnodexModCommon.modCommon.DatabaseConnection. Every query method
''' here goes through modCommon.My_SELECT on modCommon.myCon, so that connection must be usable
''' before any read. Each ReadFromAuto function runs a keyed SELECT and passes the first row to the
''' matching ReadFromRs mapper, returning True only when a row came back. The Seek functions return
''' the next free sequence number or a stored key under a parent batch. BaseListDataRead refills the
''' module-wide BaseListR from the baselist table.
''' </summary>
Module ModMedihome

    ''' <summary>
    ''' Module-wide user record whose type is defined in pelnodexVarSetup; no method in this module
    ''' assigns or reads it.
    ''' </summary>
    Public UsrR As pelnodexVarSetup.clsVarSetup.userRecord
    ''' <summary>
    ''' Passed as the AES_DECRYPT key inside BaseListDataRead's SQL, so the decrypted encdata column
    ''' is readable only when it matches the key the data was encrypted with.
    ''' </summary>
    Public Const DBPass As String = "YOUR_DB_ENCRYPTION_KEY"
    Public Const EnKey As String = "YOUR_ENCRYPTION_KEY"
    ''' <summary>
    ''' Shared settings holder that BaseListDataRead replaces with a fresh instance on every call,
    ''' so readers see only what the latest load put there.
    ''' </summary>
    Public BaseListR As pelnodexVarSetup.clsVarSetup.BaseListRecord

    ''' <summary>
    ''' Windows API call that returns nonzero when mouse or keyboard messages are waiting in the
    ''' calling thread's message queue.
    ''' </summary>
    Public Declare Function GetInputState Lib "user32" () As Integer

    ''' <summary>
    ''' Declared Auto, so the Unicode entry point is used on Windows. The value is written into the
    ''' StringBuilder, whose capacity must be passed as nSize. The return value is the number of
    ''' characters copied.
    ''' </summary>
    Public Declare Auto Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Reads one key from section "0002" of SuClient.ini in the application's startup folder,
    ''' passes it through modCommon.GetStr and trims it on the right. The 80-character buffer lets
    ''' the API copy at most 79 characters, so longer values are cut short without an error.
    ''' </summary>
    Friend Function SuClientReadToString(KeyName As String, iniPath As String) As String
        Dim AppName As String
        Dim ReturnString As System.Text.StringBuilder
        Dim DefaultValue As String
        Dim FileName As String

        ReturnString = New System.Text.StringBuilder(80)
        AppName = "0002"
        ' The API copies this default into the buffer when the key or the whole file is missing,
        ' so a missing key still yields a string rather than an empty buffer.
        DefaultValue = " "
        FileName = System.Windows.Forms.Application.StartupPath & "\" & "SuClient.ini"
        ' The count of copied characters is discarded, so a missing key cannot be told apart from
        ' a key whose stored value equals the default.
        GetPrivateProfileString(AppName, KeyName, DefaultValue, ReturnString, ReturnString.Capacity, FileName)

        SuClientReadToString = RTrim(pelnodexModCommon.modCommon.GetStr(ReturnString.ToString, 0))
    End Function

    ''' <summary>
    ''' Builds a connection string for the driver chosen by DBEtc, stores the new connection in the
    ''' ByRef Connection and opens it, then calls modCommon.DatabaseConnection on modCommon.myCon.
    ''' Connection is typed Object, so ConnectionString and Open are late-bound and need Option
    ''' Strict Off. Any DBEtc other than "3" or "4" after Trim leaves Connection as the caller
    ''' passed it, but still reaches the DatabaseConnection call. An Open failure throws out of the
    ''' method before that call.
    ''' </summary>
    Sub DBCONLOAD(DBEtc As String, ByRef Connection As Object, Server As String, Port As String,
                  UID As String, PWD As String)
        Dim istr As String

        ' Trim makes " 4" and "4 " select the same case as "4".
        Select Case Trim(DBEtc)

            Case "3"
                ' ODBC path: the named MySQL ODBC 3.51 driver must be installed on the machine, or
                ' Open throws.
                Connection = New System.Data.Odbc.OdbcConnection
                istr = "DRIVER={MySQL ODBC 3.51 Driver};"
                istr = istr & "SERVER=" & Server & ";"
                istr = istr & "PORT=" & Port & ";"
                istr = istr & "UID=" & UID & ";"
                istr = istr & "PWD=" & PWD & ";"
                istr = istr & "OPTION=16427"
                Connection.ConnectionString = istr
                Connection.Open()

            Case "4"

                ' Managed path through the MySql.Data client; the connection string names no
                ' driver.
                Connection = New MySql.Data.MySqlClient.MySqlConnection
                istr = "SERVER=" & Server & ";"
                istr = istr & "PORT=" & Port & ";"
                istr = istr & "UID=" & UID & ";"
                istr = istr & "PWD=" & PWD & ";"
                ' Lets SQL text sent on this connection use @name user variables without
                ' MySql.Data treating them as missing command parameters.
                istr = istr & "ALLOW USER VARIABLES=TRUE;"
                Connection.ConnectionString = istr
                Connection.Open()
        End Select
        ' Runs for every DBEtc value, including ones that matched no case, and is given
        ' modCommon.myCon rather than the Connection built above.
        Call pelnodexModCommon.modCommon.DatabaseConnection(pelnodexModCommon.modCommon.myCon, True, False)
    End Sub


    ''' <summary>
    ''' Loads the stbatch row whose stb_snbauto equals snbAuto into stbR and returns True, or
    ''' returns False when no row matches. stbR is reset first, so on False the caller still gets a
    ''' record with hkR sized 0 to 34 and every amount at zero, with no stale data. If several rows
    ''' share the key, only the first one returned is mapped.
    ''' </summary>
    Public Function stbReadFromAuto(ByRef stbR As stbRecord, snbAuto As Double) As Boolean
        Dim dt As DataTable
        Dim s As String = " "

        stbR = Nothing

        ' hkR(34) creates 35 elements. Index 0 is never written, because stbReadFromRs fills slots
        ' 1 to 34.
        ReDim stbR.hkR(34)

        s = " SELECT * FROM stbatch "
        ' snbAuto is a Double concatenated straight into the SQL, so the numeric column needs no
        ' quoting or escaping.
        s = s & " WHERE stb_snbauto = " & snbAuto & " "

        ' dt.Rows is read without a Nothing check, so My_SELECT must return a table even when no
        ' rows match.
        dt = pelnodexModCommon.modCommon.My_SELECT(pelnodexModCommon.modCommon.myCon, s, pelnodexModCommon.modCommon.WSREC.DBDir)
        If (dt.Rows.Count = 0) Then
            stbReadFromAuto = False
        Else
            stbReadFromAuto = True
            stbR = stbReadFromRs(dt.Rows(0))
        End If

        dt = Nothing
    End Function

    ''' <summary>
    ''' Maps one stbatch row into a new stbRecord. Each hkR slot from 1 to 34 takes five columns
    ''' built from one stem: stb_g&lt;stem&gt; goes to Bon, stb_g&lt;stem&gt;chung to Chung,
    ''' stb_g&lt;stem&gt;all to All100, stb_b&lt;stem&gt; to Bigup and stb_s_&lt;stem&gt; to
    ''' selectKumak. For example, slot 12 uses stem lab and reads stb_glab, stb_glabchung,
    ''' stb_glaball, stb_blab and stb_s_lab. The slot number is the only link between a stem and its
    ''' position, so code that indexes hkR depends on this order. snbAuto is not set here and stays
    ''' 0.
    ''' </summary>
    Public Function stbReadFromRs(dR As DataRow) As stbRecord
        stbReadFromRs = Nothing
        ' The array must be sized before the With block writes into it, because the result starts
        ' as Nothing with no array.
        ReDim stbReadFromRs.hkR(34)
        With stbReadFromRs

            .hkR(1).Bon = dR("stb_gjin")
            .hkR(1).Chung = dR("stb_gjinchung")
            .hkR(1).All100 = dR("stb_gjinall")
            .hkR(1).Bigup = dR("stb_bjin")
            .hkR(1).selectKumak = dR("stb_s_jin")

            .hkR(2).Bon = dR("stb_gib1")
            .hkR(2).Chung = dR("stb_gib1chung")
            .hkR(2).All100 = dR("stb_gib1all")
            .hkR(2).Bigup = dR("stb_bib1")
            .hkR(2).selectKumak = dR("stb_s_ib1")

            .hkR(3).Bon = dR("stb_gib2")
            .hkR(3).Chung = dR("stb_gib2chung")
            .hkR(3).All100 = dR("stb_gib2all")
            .hkR(3).Bigup = dR("stb_bib2")
            .hkR(3).selectKumak = dR("stb_s_ib2")

            .hkR(4).Bon = dR("stb_gib")
            .hkR(4).Chung = dR("stb_gibchung")
            .hkR(4).All100 = dR("stb_giball")
            .hkR(4).Bigup = dR("stb_bib")
            .hkR(4).selectKumak = dR("stb_s_ib")

            .hkR(5).Bon = dR("stb_gdiet")
            .hkR(5).Chung = dR("stb_gdietchung")
            .hkR(5).All100 = dR("stb_gdietall")
            .hkR(5).Bigup = dR("stb_bdiet")
            .hkR(5).selectKumak = dR("stb_s_diet")

            .hkR(6).Bon = dR("stb_gtoyak2")
            .hkR(6).Chung = dR("stb_gtoyak2chung")
            .hkR(6).All100 = dR("stb_gtoyak2all")
            .hkR(6).Bigup = dR("stb_btoyak2")
            .hkR(6).selectKumak = dR("stb_s_toyak2")

            .hkR(7).Bon = dR("stb_gtoyak1")
            .hkR(7).Chung = dR("stb_gtoyak1chung")
            .hkR(7).All100 = dR("stb_gtoyak1all")
            .hkR(7).Bigup = dR("stb_btoyak1")
            .hkR(7).selectKumak = dR("stb_s_toyak1")

            .hkR(8).Bon = dR("stb_gjusa2")
            .hkR(8).Chung = dR("stb_gjusa2chung")
            .hkR(8).All100 = dR("stb_gjusa2all")
            .hkR(8).Bigup = dR("stb_bjusa2")
            .hkR(8).selectKumak = dR("stb_s_jusa2")

            .hkR(9).Bon = dR("stb_gjusa1")
            .hkR(9).Chung = dR("stb_gjusa1chung")
            .hkR(9).All100 = dR("stb_gjusa1all")
            .hkR(9).Bigup = dR("stb_bjusa1")
            .hkR(9).selectKumak = dR("stb_s_jusa1")

            .hkR(10).Bon = dR("stb_gmachi")
            .hkR(10).Chung = dR("stb_gmachichung")
            .hkR(10).All100 = dR("stb_gmachiall")
            .hkR(10).Bigup = dR("stb_bmachi")
            .hkR(10).selectKumak = dR("stb_s_machi")

            .hkR(11).Bon = dR("stb_gsusul")
            .hkR(11).Chung = dR("stb_gsusulchung")
            .hkR(11).All100 = dR("stb_gsusulall")
            .hkR(11).Bigup = dR("stb_bsusul")
            .hkR(11).selectKumak = dR("stb_s_susul")

            .hkR(12).Bon = dR("stb_glab")
            .hkR(12).Chung = dR("stb_glabchung")
            .hkR(12).All100 = dR("stb_glaball")
            .hkR(12).Bigup = dR("stb_blab")
            .hkR(12).selectKumak = dR("stb_s_lab")

            .hkR(13).Bon = dR("stb_gxray")
            .hkR(13).Chung = dR("stb_gxraychung")
            .hkR(13).All100 = dR("stb_gxrayall")
            .hkR(13).Bigup = dR("stb_bxray")
            .hkR(13).selectKumak = dR("stb_s_xray")

            .hkR(14).Bon = dR("stb_gxraychiryo")
            .hkR(14).Chung = dR("stb_gxraychiryochung")
            .hkR(14).All100 = dR("stb_gxraychiryoall")
            .hkR(14).Bigup = dR("stb_bxraychiryo")
            .hkR(14).selectKumak = dR("stb_s_xraychiryo")

            .hkR(15).Bon = dR("stb_gjaeryo")
            .hkR(15).Chung = dR("stb_gjaeryochung")
            .hkR(15).All100 = dR("stb_gjaeryoall")
            .hkR(15).Bigup = dR("stb_bjaeryo")
            .hkR(15).selectKumak = dR("stb_s_jaeryo")

            .hkR(16).Bon = dR("stb_gihak")
            .hkR(16).Chung = dR("stb_gihakchung")
            .hkR(16).All100 = dR("stb_gihakall")
            .hkR(16).Bigup = dR("stb_bihak")
            .hkR(16).selectKumak = dR("stb_s_ihak")

            .hkR(17).Bon = dR("stb_gjong")
            .hkR(17).Chung = dR("stb_gjongchung")
            .hkR(17).All100 = dR("stb_gjongall")
            .hkR(17).Bigup = dR("stb_bjong")
            .hkR(17).selectKumak = dR("stb_s_jong")

            .hkR(18).Bon = dR("stb_gblood")
            .hkR(18).Chung = dR("stb_gbloodchung")
            .hkR(18).All100 = dR("stb_gbloodall")
            .hkR(18).Bigup = dR("stb_bblood")
            .hkR(18).selectKumak = dR("stb_s_blood")

            .hkR(19).Bon = dR("stb_gct")
            .hkR(19).Chung = dR("stb_gctchung")
            .hkR(19).All100 = dR("stb_gctall")
            .hkR(19).Bigup = dR("stb_bct")
            .hkR(19).selectKumak = dR("stb_s_ct")


            .hkR(20).Bon = dR("stb_gmri")
            .hkR(20).Chung = dR("stb_gmrichung")
            .hkR(20).All100 = dR("stb_gmriall")
            .hkR(20).Bigup = dR("stb_bmri")
            .hkR(20).selectKumak = dR("stb_s_mri")

            .hkR(21).Bon = dR("stb_gpet")
            .hkR(21).Chung = dR("stb_gpetchung")
            .hkR(21).All100 = dR("stb_gpetall")
            .hkR(21).Bigup = dR("stb_bpet")
            .hkR(21).selectKumak = dR("stb_s_pet")

            .hkR(22).Bon = dR("stb_gsono")
            .hkR(22).Chung = dR("stb_gsonochung")
            .hkR(22).All100 = dR("stb_gsonoall")
            .hkR(22).Bigup = dR("stb_bsono")
            .hkR(22).selectKumak = dR("stb_s_sono")

            .hkR(23).Bon = dR("stb_gbo")
            .hkR(23).Chung = dR("stb_gbochung")
            .hkR(23).All100 = dR("stb_gboall")
            .hkR(23).Bigup = dR("stb_bbo")
            .hkR(23).selectKumak = dR("stb_s_bo")

            .hkR(24).Bon = dR("stb_gkita")
            .hkR(24).Chung = dR("stb_gkitachung")
            .hkR(24).All100 = dR("stb_gkitaall")
            .hkR(24).Bigup = dR("stb_bkita")
            .hkR(24).selectKumak = dR("stb_s_kita")

            .hkR(25).Bon = dR("stb_gldrg")
            .hkR(25).Chung = dR("stb_gldrgchung")
            .hkR(25).All100 = dR("stb_gldrgall")
            .hkR(25).Bigup = dR("stb_bldrg")
            .hkR(25).selectKumak = dR("stb_s_ldrg")

            .hkR(26).Bon = dR("stb_ghansisul")
            .hkR(26).Chung = dR("stb_ghansisulchung")
            .hkR(26).All100 = dR("stb_ghansisulall")
            .hkR(26).Bigup = dR("stb_bhansisul")
            .hkR(26).selectKumak = dR("stb_s_hansisul")

            .hkR(27).Bon = dR("stb_ghanmulri")
            .hkR(27).Chung = dR("stb_ghanmulrichung")
            .hkR(27).All100 = dR("stb_ghanmulriall")
            .hkR(27).Bigup = dR("stb_bhanmulri")
            .hkR(27).selectKumak = dR("stb_s_hanmulri")

            .hkR(28).Bon = dR("stb_ghanchupyak")
            .hkR(28).Chung = dR("stb_ghanchupyakchung")
            .hkR(28).All100 = dR("stb_ghanchupyakall")
            .hkR(28).Bigup = dR("stb_bhanchupyak")
            .hkR(28).selectKumak = dR("stb_s_hanchupyak")

            .hkR(29).Bon = dR("stb_gbelow")
            .hkR(29).Chung = dR("stb_gbelowchung")
            .hkR(29).All100 = dR("stb_gbelowall")
            .hkR(29).Bigup = dR("stb_bbelow")
            .hkR(29).selectKumak = dR("stb_s_below")

            .hkR(30).Bon = dR("stb_gnp")
            .hkR(30).Chung = dR("stb_gnpchung")
            .hkR(30).All100 = dR("stb_gnpall")
            .hkR(30).Bigup = dR("stb_bnp")
            .hkR(30).selectKumak = dR("stb_s_np")

            ' DataRow name lookup falls back to a case-insensitive match, so the mixed-case
            ' stb_gldrgChong finds the same column as a lower-case spelling.
            .hkR(31).Bon = dR("stb_gldrgChong")
            .hkR(31).Chung = dR("stb_gldrgchongchung")
            .hkR(31).All100 = dR("stb_gldrgChongall")
            .hkR(31).Bigup = dR("stb_bldrgChong")
            .hkR(31).selectKumak = dR("stb_s_ldrgchong")

            .hkR(32).Bon = dR("stb_gwdrg")
            .hkR(32).Chung = dR("stb_gwdrgchung")
            .hkR(32).All100 = dR("stb_gwdrgall")
            .hkR(32).Bigup = dR("stb_bwdrg")
            .hkR(32).selectKumak = dR("stb_s_wdrg")

            .hkR(33).Bon = dR("stb_gdrg")
            .hkR(33).Chung = dR("stb_gdrgchung")
            .hkR(33).All100 = dR("stb_gdrgall")
            .hkR(33).Bigup = dR("stb_bdrg")
            .hkR(33).selectKumak = dR("stb_s_drg")

            .hkR(34).Bon = dR("stb_gchong")
            .hkR(34).Chung = dR("stb_gchongchung")
            .hkR(34).All100 = dR("stb_gchongall")
            .hkR(34).Bigup = dR("stb_bchong")
            .hkR(34).selectKumak = dR("stb_s_chong")


            ' Only bonIndex goes through & "" before Trim, which turns a DBNull into an empty
            ' string. The numeric totals below, like the hkR amounts above, are converted directly
            ' from the row values.
            .bonIndex = Trim(dR("stb_bonindex") & "")
            .Ilsu = dR("stb_ilsu")
            .sChong = dR("stb_schong")
            .chongKumak = dR("stb_chongkumak")
            .bonKumak = dR("stb_bonkumak")
            .chungKumak = dR("stb_chungkumak")
            .bigupKumak = dR("stb_bigupkumak")
            .jangKumak = dR("stb_jangkumak")
            .jiwonKumak = dR("stb_jiwonkumak")
            .allKumak = dR("stb_allkumak")
            .allChongKumak = dR("stb_allchongkumak")
            .aChongKumak = dR("stb_achongkumak")
            .bChongKumak = dR("stb_bchongkumak")
            .bChungKumak = dR("stb_bchungkumak")
            .pregKumak = dR("stb_pregkumak")
            .pregBigup = dR("stb_pregbigup")
            .daebulKumak = dR("stb_daebulkumak")
            .sangKumak = dR("stb_sangkumak")
            .drugMargin = dR("stb_drugmargin")
        End With
    End Function

    ''' <summary>
    ''' Header totals of one stbatch row plus hkR, the per-category breakdown that stbReadFromRs
    ''' fills at indexes 1 to 34.
    ''' </summary>
    Friend Structure stbRecord
        Public snbAuto As Double
        Public bonIndex As String
        Public Ilsu As Integer
        Public sChong As Double
        Public chongKumak As Double
        Public bonKumak As Double
        Public chungKumak As Double
        Public bigupKumak As Double
        Public jangKumak As Double
        Public jiwonKumak As Double
        Public allKumak As Double
        Public allChongKumak As Double
        Public aChongKumak As Double
        Public bChongKumak As Double
        Public bChungKumak As Double
        Public pregKumak As Double
        Public pregBigup As Double
        Public daebulKumak As Double
        Public sangKumak As Double
        Public drugMargin As Double
        ''' <summary>
        ''' Nothing in a default instance; it must be sized through New(True) or ReDim before any
        ''' element is indexed.
        ''' </summary>
        Public hkR() As hKumakRecord
        ''' <summary>
        ''' Five amounts for one category slot. All are Doubles, so a fresh element is already zero.
        ''' </summary>
        Structure hKumakRecord
            Public Bon As Double
            Public Chung As Double
            Public All100 As Double
            Public Bigup As Double
            Public selectKumak As Double
            ''' <summary>
            ''' Zeroes the five amounts in place, so a slot that already holds values can be reused.
            ''' </summary>
            Public Sub Initialize()
                Bon = 0
                Chung = 0
                All100 = 0
                Bigup = 0
                selectKumak = 0
            End Sub
        End Structure

        ''' <summary>
        ''' BaseSetting is never tested. The parameter exists because a VB structure cannot declare
        ''' a parameterless Sub New, and the body only sizes hkR to 0..34.
        ''' </summary>
        Public Sub New(BaseSetting As Boolean)
            ReDim hkR(34)
        End Sub


    End Structure

    ''' <summary>
    ''' Maps one row of slb_ columns into a new slbRecord with no column-existence checks, so every
    ''' listed column must exist in the row's table or the indexer throws. Text columns go through
    ''' &amp; "" and Trim, which turns a DBNull into an empty string. Numeric columns are converted
    ''' directly.
    ''' </summary>
    Public Function slbReadFromRs(dR As DataRow) As slbRecord
        slbReadFromRs = New slbRecord()
        With slbReadFromRs
            .snbAuto = dR("slb_snbauto")
            .Seq = dR("slb_seq")
            .ysCode = Trim(dR("slb_yscode") & "")
            .yCode = Trim(dR("slb_ycode") & "")
            .ysMyung = Trim(dR("slb_ysmyung") & "")
            .Yakgu = Trim(dR("slb_yakgu") & "")
            .hCode = Trim(dR("slb_hcode") & "")
            .mCode = Trim(dR("slb_mcode") & "")
            .Gasan = Trim(dR("slb_gasan") & "")
            .ysGu = Trim(dR("slb_ysgu") & "")
            .Gu = Trim(dR("slb_gu") & "")
            .Wecode = Trim(dR("slb_wecode") & "")
            .Ilto = dR("slb_ilto")
            .Haesu = dR("slb_haesu")
            .Chongto = dR("slb_chongto")
            .hToyak = dR("slb_htoyak")
            .Danga = dR("slb_danga")
            .Kumak = dR("slb_kumak")
            .mDanga = dR("slb_mdanga")
            .cDanga = dR("slb_cdanga")
            .drugMargin = dR("slb_drugmargin")
            .addCode = Trim(dR("slb_addcode") & "")
            .bonKumak = dR("slb_bonkumak")
            .chungKumak = dR("slb_chungkumak")
            .allKumak = dR("slb_allkumak")
            .selectKumak = dR("slb_selectkumak")
            .bigupKumak = dR("slb_bigupkumak")
            .Fymd = Trim(dR("slb_fymd") & "")
            .Lymd = Trim(dR("slb_lymd") & "")
            .dpGubun = Trim(dR("slb_dpgubun") & "")
            .dpCode = Trim(dR("slb_dpcode") & "")
            .dpYoyangkiho = Trim(dR("slb_dpyoyangkiho") & "")
            .ohCode = Trim(dR("slb_ohcode") & "")
            .omCode = Trim(dR("slb_omcode") & "")
            .Saup = Trim(dR("slb_saup") & "")
            .Hanbang = Trim(dR("slb_hanbang") & "")
        End With
    End Function

    ''' <summary>
    ''' Field-for-field image of the slb_ columns read by slbReadFromRs. Seq, Haesu and Chongto are
    ''' Integer, so a fractional source value is rounded on assignment.
    ''' </summary>
    Friend Structure slbRecord
        Public snbAuto As Double
        Public Seq As Integer
        Public ysCode As String
        Public yCode As String
        Public ysMyung As String
        Public Yakgu As String
        Public hCode As String
        Public mCode As String
        Public Gasan As String
        Public ysGu As String
        Public Gu As String
        Public Wecode As String
        Public Ilto As Double
        Public Haesu As Integer
        Public Chongto As Integer
        Public hToyak As Double
        Public Danga As Double
        Public Kumak As Double
        Public mDanga As Double
        Public cDanga As Double
        Public drugMargin As Double
        Public addCode As String
        Public bonKumak As Double
        Public chungKumak As Double
        Public allKumak As Double
        Public selectKumak As Double
        Public bigupKumak As Double
        Public Fymd As String
        Public Lymd As String
        Public dpGubun As String
        Public dpCode As String
        Public dpYoyangkiho As String
        Public ohCode As String
        Public omCode As String
        Public Saup As String
        Public Hanbang As String

    End Structure

    ''' <summary>
    ''' Loads the snbatch row with snb_auto equal to snbAuto, unless it is marked snb_dc = '1', and
    ''' returns True; otherwise it returns False. snb2R is first set to New snb2Record(True), so on
    ''' False the caller gets the "0" flag defaults. On True, snb2R is replaced by the result of
    ''' snbReadFromRs, which starts from an empty record and does not apply those defaults.
    ''' </summary>
    Public Function snbReadFromAuto(ByRef snb2R As snb2Record, snbAuto As Double) As Boolean
        Dim dt As DataTable
        Dim s As String = " "

        snb2R = New snb2Record(True)

        s = " SELECT * FROM snbatch "
        s = s & " WHERE snb_auto = " & snbAuto & " "
        ' A NULL snb_dc also fails the <> comparison in SQL, so rows with no snb_dc value are
        ' excluded as well as those marked '1'.
        s = s & " AND snb_dc <> '1' "

        dt = pelnodexModCommon.modCommon.My_SELECT(pelnodexModCommon.modCommon.myCon, s, pelnodexModCommon.modCommon.WSREC.DBDir)
        If (dt.Rows.Count = 0) Then
            snbReadFromAuto = False
        Else
            snbReadFromAuto = True
            snb2R = snbReadFromRs(dt.Rows(0))
        End If

        dt = Nothing
    End Function

    ''' <summary>
    ''' Maps one snbatch row into an snb2Record and accepts result sets that carry only some snb_
    ''' columns. The result starts as Nothing rather than New(True), so the constructor's "0"
    ''' defaults are not applied. Several fields are never read here and keep their default values,
    ''' for example Etc6 to Etc10, Vender, Teymd, teTime, Checked, baseChamgo, Gongsang and vCode.
    ''' </summary>
    Friend Function snbReadFromRs(dR As DataRow) As snb2Record
        snbReadFromRs = Nothing
        With snbReadFromRs
            ' Returns the column value when the row's table has that column, and Nothing
            ' otherwise. Nothing then becomes 0 in numeric fields, and after & "" it becomes an
            ' empty string in text fields.
            Dim dR_Exists As Func(Of String, Object) = Function(Str)
                                                           If dR.Table.Columns.Contains(Str) Then
                                                               Return dR(Str)
                                                           Else
                                                               Return Nothing
                                                           End If
                                                       End Function

            .Auto = dR_Exists("snb_auto")
            .itAuto = dR_Exists("snb_itauto")
            .Initial = Trim(dR_Exists("snb_initial") & "")
            .Calculated = Trim(dR_Exists("snb_calculated") & "")
            .Check = Trim(dR_Exists("snb_check") & "")
            .careCheck = Trim(dR_Exists("snb_carecheck") & "")
            .Index = Trim(dR_Exists("snb_index") & "")
            .Saup = Trim(dR_Exists("snb_saup") & "")
            .Weibgu = Trim(dR_Exists("snb_weibgu") & "")
            .Chart = Trim(dR_Exists("snb_chart") & "")
            .Yuhyung = Trim(dR_Exists("snb_yuhyung") & "")
            .Jinchal = Trim(dR_Exists("snb_jinchal") & "")
            .Ymd = Trim(dR_Exists("snb_ymd") & "")
            .Ibymd = Trim(dR_Exists("snb_ibymd") & "")
            .Jabo = Trim(dR_Exists("snb_jabo") & "")
            .Ym = Trim(dR_Exists("snb_ym") & "")
            .Fymd = Trim(dR_Exists("snb_fymd") & "")
            .Lymd = Trim(dR_Exists("snb_lymd") & "")
            .Suname = Trim(dR_Exists("snb_suname") & "")
            .Sex = Trim(dR_Exists("snb_sex") & "")
            ' Age is a String but receives the raw value without & "" and Trim, so a missing
            ' column leaves it Nothing rather than an empty string.
            .Age = dR_Exists("snb_age")
            ' Slashes are removed after trimming; for example " 12/34 " becomes "1234".
            .bsCode = Replace(Trim(dR_Exists("snb_bscode") & ""), "/", "")
            .Gonghyu = Trim(dR_Exists("snb_gonghyu") & "")
            .Kwamok = Trim(dR_Exists("snb_kwamok") & "")
            .drgCode = Trim(dR_Exists("snb_drgcode") & "")
            .Jongbl = Trim(dR_Exists("snb_jongbl") & "")
            .Ilsu = dR_Exists("snb_ilsu")
            .chongKumak = dR_Exists("snb_chongkumak")
            .chungKumak = dR_Exists("snb_chungkumak")
            .bonKumak = dR_Exists("snb_bonkumak")
            .bigupKumak = dR_Exists("snb_bigupkumak")
            .jangKumak = dR_Exists("snb_jangkumak")
            .jiwonKumak = dR_Exists("snb_jiwonkumak")
            .pregKumak = dR_Exists("snb_pregkumak")
            .pregBigup = dR_Exists("snb_pregbigup")
            .daebulKumak = dR_Exists("snb_daebulkumak")
            .sangKumak = dR_Exists("snb_sangkumak")
            .all100 = dR_Exists("snb_all100")
            .Chong = dR_Exists("snb_chong")
            .bChung = dR_Exists("snb_bchung")
            .aChong = dR_Exists("snb_achong")
            .bChong = dR_Exists("snb_bchong")
            .drugMargin = dR_Exists("snb_drugmargin")
            .sChong = dR_Exists("snb_schong")
            .bbonKumak = dR_Exists("snb_bbonkumak")
            .Duty = Trim(dR_Exists("snb_duty") & "")
            .Chamgo = Trim(dR_Exists("snb_chamgo") & "")
            .Dc = Trim(dR_Exists("snb_dc") & "")
            .inUser = Trim(dR_Exists("snb_inuser") & "")
            .dcUser = Trim(dR_Exists("snb_dcuser") & "")
            .inDate = Trim(dR_Exists("snb_indate") & "")
            .dcDate = Trim(dR_Exists("snb_dcdate") & "")
            .Kind = Trim(dR_Exists("snb_kind") & "")
            .engageKumak = dR_Exists("snb_engagekumak")
            .addKumak = dR_Exists("snb_addkumak")
            .calMethod = Trim(dR_Exists("snb_calmethod") & "")
            .calDay = Trim(dR_Exists("snb_calday") & "")
            .snDay = Trim(dR_Exists("snb_snday") & "")
            .notCalculate = Trim(dR_Exists("snb_notcalculate") & "")
            .addBigup = Trim(dR_Exists("snb_addbigup") & "")
            .careKumak = dR_Exists("snb_carekumak")
            .daiperKumak = dR_Exists("snb_daiperkumak")
            .etcKumak = dR_Exists("snb_etckumak")
            .snKumak = dR_Exists("snb_snkumak")
            .restKumak = dR_Exists("snb_restkumak")
            .careTotal = dR_Exists("snb_caretotal")
            .careRest = dR_Exists("snb_carerest")
            .daiperRest = dR_Exists("snb_daiperrest")
            .etcRest = dR_Exists("snb_etcrest")
            .guardianName = Trim(dR_Exists("snb_guardianname") & "")
            .guardianTel = Trim(dR_Exists("snb_guardiantel") & "")
            .guardianName2 = Trim(dR_Exists("snb_guardianname2") & "")
            .guardianTel2 = Trim(dR_Exists("snb_guardiantel2") & "")
            ' dcPer and the other percentage fields are Integer, so a fractional column value is
            ' rounded on assignment.
            .dcPer = dR_Exists("snb_dcper")
            .dcBigupPer = dR_Exists("snb_dcbigupper")
            .dcKumak = dR_Exists("snb_dckumak")
            .dcCarePer = dR_Exists("snb_dccareper")
            .dcDaiperPer = dR_Exists("snb_dcdaiperper")
            .dcEtcPer = dR_Exists("snb_dcetcper")
            .dcCareKumak = dR_Exists("snb_dccarekumak")
            .dcDaiperKumak = dR_Exists("snb_dcdaiperkumak")
            .dcEtcKumak = dR_Exists("snb_dcetckumak")
            .baseEngageKumak = dR_Exists("snb_baseengagekumak")
            .baseEngageDayKumak = dR_Exists("snb_baseengagedaykumak")
            .baseCareKumak = dR_Exists("snb_basecarekumak")
            .baseCareDayKumak = dR_Exists("snb_basecaredaykumak")
            .baseDaiperKumak = dR_Exists("snb_basedaiperkumak")
            .baseDaiperDayKumak = dR_Exists("snb_basedaiperdaykumak")
            .baseEtcKumak = dR_Exists("snb_baseetckumak")
            .baseEtcDayKumak = dR_Exists("snb_baseetcdaykumak")
            .exceptionKumak = dR_Exists("snb_exceptionkumak")
            .lastYmd = Trim(dR_Exists("snb_lastymd") & "")
            .careLast = Trim(dR_Exists("snb_carelast") & "")
            .Etc1 = Trim(dR_Exists("snb_etc1") & "")
            .Etc2 = Trim(dR_Exists("snb_etc2") & "")
            .Etc3 = Trim(dR_Exists("snb_etc3") & "")
            .Etc4 = Trim(dR_Exists("snb_etc4") & "")
            .Etc5 = Trim(dR_Exists("snb_etc5") & "")
            .notPayKumak = dR_Exists("snb_notpaykumak")
            .etcKumak1 = dR_Exists("snb_etckumak1")
            .etcKumak2 = dR_Exists("snb_etckumak2")
            .etcKumak3 = dR_Exists("snb_etckumak3")
            .etcKumak4 = dR_Exists("snb_etckumak4")
            .etcKumak5 = dR_Exists("snb_etckumak5")

        End With
    End Function

    ''' <summary>
    ''' In-memory image of one snbatch row as read by snbReadFromRs, plus fields that the mapper
    ''' leaves for callers to set.
    ''' </summary>
    Friend Structure snb2Record
        Public Auto As Double
        Public itAuto As Double
        Public Initial As String
        Public Calculated As String
        Public Check As String
        Public careCheck As String
        Public Index As String
        Public Saup As String
        Public Weibgu As String
        Public Chart As String
        Public Yuhyung As String
        Public Jinchal As String
        Public Ymd As String
        Public Ibymd As String
        Public Ym As String
        Public Fymd As String
        Public Lymd As String
        Public Suname As String
        Public Sex As String
        Public Age As String
        Public bsCode As String
        Public Gonghyu As String
        Public Kwamok As String
        Public drgCode As String
        Public Jongbl As String
        Public Ilsu As Integer
        Public chongKumak As Double
        Public chungKumak As Double
        Public bonKumak As Double
        Public bigupKumak As Double
        Public jangKumak As Double
        Public jiwonKumak As Double
        Public pregKumak As Double
        Public pregBigup As Double
        Public daebulKumak As Double
        Public sangKumak As Double
        Public all100 As Double
        Public Chong As Double
        Public bChung As Double
        Public aChong As Double
        Public bChong As Double
        Public drugMargin As Double
        Public sChong As Double
        Public bbonKumak As Double
        Public Duty As String
        Public Chamgo As String
        Public Dc As String
        Public inUser As String
        Public dcUser As String
        Public inDate As String
        Public dcDate As String
        Public Kind As String
        Public engageKumak As Double
        Public addKumak As Double
        Public calMethod As String
        Public calDay As String
        Public snDay As String
        Public notCalculate As String
        Public addBigup As String
        Public careKumak As Double
        Public daiperKumak As Double
        Public etcKumak As Double
        Public snKumak As Double
        Public restKumak As Double
        Public careTotal As Double
        Public careRest As Double
        Public daiperRest As Double
        Public etcRest As Double
        Public guardianName As String
        Public guardianTel As String
        Public guardianName2 As String
        Public guardianTel2 As String
        Public dcPer As Integer
        Public dcBigupPer As Integer
        Public dcCarePer As Integer
        Public dcDaiperPer As Integer
        Public dcEtcPer As Integer
        Public dcCareKumak As Double
        Public dcDaiperKumak As Double
        ''' <summary>
        ''' Declared Integer, unlike the neighbouring dc amounts, so a fractional dcEtcKumak value
        ''' is rounded on assignment.
        ''' </summary>
        Public dcEtcKumak As Integer
        Public dcKumak As Double
        Public baseEngageKumak As Double
        Public baseEngageDayKumak As Double
        Public baseCareKumak As Double
        Public baseCareDayKumak As Double
        Public baseDaiperKumak As Double
        Public baseDaiperDayKumak As Double
        Public baseEtcKumak As Double
        Public baseEtcDayKumak As Double
        Public exceptionKumak As Double
        Public lastYmd As String
        Public careLast As String
        Public Etc1 As String
        Public Etc2 As String
        Public Etc3 As String
        Public Etc4 As String
        Public Etc5 As String
        Public Etc6 As String
        Public Etc7 As String
        Public Etc8 As String
        Public Etc9 As String
        Public Etc10 As String
        Public Vender As String
        Public Teymd As String
        Public teTime As String
        Public Checked As Boolean
        Public baseChamgo As String
        Public Jabo As String
        Public Gongsang As String
        Public vCode As String
        Public notPayKumak As Double
        Public etcKumak1 As Double
        Public etcKumak2 As Double
        Public etcKumak3 As Double
        Public etcKumak4 As Double
        Public etcKumak5 As Double

        ''' <summary>
        ''' BaseSetting is not tested. Any call sets the nine flag strings below to "0" and leaves
        ''' every other field at its default.
        ''' </summary>
        Public Sub New(BaseSetting As Boolean)
            Initial = "0"
            Calculated = "0"
            Check = "0"
            careCheck = "0"
            Index = "0"
            calMethod = "0"
            notCalculate = "0"
            addBigup = "0"
            Jabo = "0"

        End Sub

    End Structure

    ''' <summary>
    ''' Record for one snbatchlist entry, keyed by snbAuto, Section and Seq, which are the columns
    ''' that snblSeqSeek and snblAutoSeek filter on.
    ''' </summary>
    Friend Structure snblRecord
        Public Auto As Double
        Public snbAuto As Double
        Public Section As String
        Public Seq As Integer
        Public snAuto As Double
        Public Snymd As String
        Public Check As String
        Public careCheck As String
        Public Sunapgu As String
        Public Tongyn As String
        Public cashKumak As Double
        Public cardKumak As Double
        Public cashYongKumak As Double
        Public dcKumak As Double
        Public sdcKumak As Double
        Public misuKumak As Double
        Public restKumak As Double
        Public careKumak As Double
        Public daiperKumak As Double
        Public etcKumak As Double
        Public careTotal As Double
        Public careRest As Double
        Public daiperRest As Double
        Public etcRest As Double
        Public depositKumak As Double
        Public depositRest As Double
        Public careCashKumak As Double
        Public careCardKumak As Double
        Public careDcKumak As Double
        Public careSDcKumak As Double
        Public daiperCashKumak As Double
        Public daiperCardKumak As Double
        Public daiperDcKumak As Double
        Public daiperSDcKumak As Double
        Public etcCashKumak As Double
        Public etcCardKumak As Double
        Public etcDcKumak As Double
        Public etcSDcKumak As Double
        Public Dc As String
        Public inUser As String
        Public dcUser As String
        Public inDate As String
        Public dcDate As String
        Public Etc1 As String
        Public Etc2 As String
        Public Etc3 As String
        Public Etc4 As String
        Public Etc5 As String
        Public Etc6 As String
        Public Etc7 As String
        Public Etc8 As String
        Public Etc9 As String
        Public Etc10 As String
        Public CsAuto As Double
        Public prevCashKumak As Double
        Public prevCashYongKumak As Double
        Public prevCardKumak As Double
        Public prevDcKumak As Double
        ''' <summary>
        ''' Defaults are applied only when BaseSetting is True. New(False) leaves every field at its
        ''' default, the same as a default instance of the structure.
        ''' </summary>
        Public Sub New(BaseSetting As Boolean)
            If BaseSetting Then
                Section = "0"
                Check = "0"
                careCheck = "0"
                Sunapgu = "0"
                Tongyn = "N"
            End If
        End Sub
    End Structure

    ''' <summary>
    ''' Returns the next Seq for the given batch and section, counting only rows not marked snbl_dc
    ''' = '1'. The aggregate query always yields one row, and IFNULL turns an empty set into 0. The
    ''' result is therefore 1 for a new section; with live rows at seq 1, 2 and 5 it returns 6. The
    ''' value is read as "Seq" although the alias is seq, which works because DataRow falls back to
    ''' a case-insensitive name match.
    ''' </summary>
    Public Function snblSeqSeek(snbAuto As Double, Section As String) As Integer
        Dim dt As DataTable
        Dim s As String = ""


        s = " SELECT IFNULL(MAX(snbl_seq), 0) AS seq FROM snbatchlist "
        s = s & " WHERE snbl_snbauto = " & snbAuto & " "
        ' & "" turns a Nothing section into an empty string before MySqlHelper.EscapeString, so
        ' Nothing matches rows whose snbl_section is ''.
        s = s & " AND snbl_section = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Section & "") & "' "
        s = s & " AND snbl_dc <> '1' "
        dt = pelnodexModCommon.modCommon.My_SELECT(pelnodexModCommon.modCommon.myCon, s, pelnodexModCommon.modCommon.WSREC.DBDir)
        If (dt.Rows.Count = 0) Then
            snblSeqSeek = 1
        Else
            snblSeqSeek = dt.Rows(0)("Seq") + 1
        End If

        dt = Nothing
    End Function

    ''' <summary>
    ''' Returns snbl_auto for the live snbatchlist row that matches the batch, section and seq, or 0
    ''' when none matches, so callers read 0 as not found. If several rows match, the first one the
    ''' server returns is used.
    ''' </summary>
    Public Function snblAutoSeek(snbAuto As Double, Section As String, Seq As Integer) As Double
        Dim dt As DataTable
        Dim s As String = " "

        s = " SELECT snbl_auto FROM snbatchlist "
        s = s & " WHERE snbl_snbauto = " & snbAuto & " "
        s = s & " AND snbl_section = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Section & "") & "' "
        s = s & " AND snbl_seq = " & Seq & " "
        s = s & " AND snbl_dc <> '1' "

        dt = pelnodexModCommon.modCommon.My_SELECT(pelnodexModCommon.modCommon.myCon, s, pelnodexModCommon.modCommon.WSREC.DBDir)
        If (dt.Rows.Count = 0) Then
            snblAutoSeek = 0
        Else
            snblAutoSeek = dt.Rows(0)("snbl_auto")
        End If

        dt = Nothing
    End Function

    ''' <summary>
    ''' Maps one row of snbm_ columns into an snbmRecord, using the same column-existence lambda as
    ''' snbReadFromRs. It starts from New snbmRecord(True), but Section, Kind and Dc are then
    ''' overwritten from the row, so a missing column gives an empty string instead of the "0"
    ''' default. Saup, Weibgu, Yuhyung, Jinchal and Sunapgu are not read and stay Nothing.
    ''' </summary>
    Public Function snbmReadFromRs(dR As DataRow) As snbmRecord

        snbmReadFromRs = New snbmRecord(True)
        With snbmReadFromRs
            Dim dR_Exists As Func(Of String, Object) = Function(Str)
                                                           If dR.Table.Columns.Contains(Str) Then
                                                               Return dR(Str)
                                                           Else
                                                               Return Nothing
                                                           End If
                                                       End Function

            .Auto = dR_Exists("snbm_auto")
            .Section = Trim(dR_Exists("snbm_section") & "")
            .Kind = Trim(dR_Exists("snbm_kind") & "")
            .itAuto = dR_Exists("snbm_itauto")
            .Chart = Trim(dR_Exists("snbm_chart") & "")
            .snbmAuto = dR_Exists("snbm_snbmauto")
            .Seq = dR_Exists("snbm_seq")
            .snblAuto = dR_Exists("snbm_snblauto")
            .Ymd = Trim(dR_Exists("snbm_ymd") & "")
            .Check = Trim(dR_Exists("snbm_check") & "")
            .depositKumak = dR_Exists("snbm_depositkumak")
            .depositRest = dR_Exists("snbm_depositrest")

            .Name = Trim(dR_Exists("snbm_name") & "")
            .Dc = Trim(dR_Exists("snbm_dc") & "")
            .inUser = Trim(dR_Exists("snbm_inuser") & "")
            .dcUser = Trim(dR_Exists("snbm_dcuser") & "")
            .inDate = Trim(dR_Exists("snbm_indate") & "")
            .dcDate = Trim(dR_Exists("snbm_dcdate") & "")
            .Etc1 = Trim(dR_Exists("snbm_etc1") & "")
            .Etc2 = Trim(dR_Exists("snbm_etc2") & "")
            .Etc3 = Trim(dR_Exists("snbm_etc3") & "")
            .Etc4 = Trim(dR_Exists("snbm_etc4") & "")
            .Etc5 = Trim(dR_Exists("snbm_etc5") & "")
        End With
    End Function

    ''' <summary>
    ''' Holds the snbm_ columns read by snbmReadFromRs, plus five descriptive fields that the mapper
    ''' leaves for callers to fill.
    ''' </summary>
    Friend Structure snbmRecord
        Public Auto As Double
        Public Section As String
        Public Kind As String
        Public itAuto As Double
        Public Chart As String
        Public snbmAuto As Double
        Public Seq As Integer
        Public snblAuto As Double
        Public Ymd As String
        Public Check As String
        Public depositKumak As Double
        Public depositRest As Double

        'Basic Data.
        Public Name As String
        Public Dc As String
        Public inUser As String
        Public dcUser As String
        Public inDate As String
        Public dcDate As String
        Public Etc1 As String
        Public Etc2 As String
        Public Etc3 As String
        Public Etc4 As String
        Public Etc5 As String

        Public Saup As String
        Public Weibgu As String
        Public Yuhyung As String
        Public Jinchal As String
        Public Sunapgu As String

        ''' <summary>
        ''' Section, Kind and Dc default to "0" only when BaseSetting is True.
        ''' </summary>
        Public Sub New(BaseSetting As Boolean)
            If BaseSetting Then
                Section = "0"
                Kind = "0"
                Dc = "0"
            End If
        End Sub
    End Structure

    ''' <summary>
    ''' Returns one more than the highest live snbm_seq for section '1' with the given kind, itAuto,
    ''' chart and snbmAuto, or 1 when there are none. The aggregate always produces a single row
    ''' with IFNULL mapping an empty set to 0; for example, live seqs 1 and 2 give 3. As in
    ''' snblSeqSeek, the "Seq" lookup relies on the case-insensitive match against the seq alias.
    ''' </summary>
    Public Function snbmMaxSeqSeek(snbmAuto As Double, snbmKind As String, itAuto As Double, Chart As String) As Integer
        Dim dt As DataTable
        Dim s As String = ""


        s = " SELECT IFNULL(MAX(snbm_seq), 0) AS seq FROM snbatchmoney "
        ' Section is fixed to '1'; the other filters come from the arguments, with the string
        ' arguments escaped and the numbers concatenated as text.
        s = s & " WHERE snbm_section = '1' "
        s = s & " AND snbm_kind = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(snbmKind & "") & "' "
        s = s & " AND snbm_itauto = " & itAuto & " "
        s = s & " AND snbm_chart = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Chart & "") & "' "
        s = s & " AND snbm_snbmauto = " & snbmAuto & " "
        s = s & " AND snbm_dc <> '1' "
        s = s & " ORDER BY snbm_ymd ASC, snbm_auto ASC "

        dt = pelnodexModCommon.modCommon.My_SELECT(pelnodexModCommon.modCommon.myCon, s, pelnodexModCommon.modCommon.WSREC.DBDir)
        If (dt.Rows.Count = 0) Then
            snbmMaxSeqSeek = 1
        Else
            snbmMaxSeqSeek = dt.Rows(0)("Seq") + 1

        End If

        dt = Nothing
    End Function

    ''' <summary>
    ''' Reloads BaseListR from baselist, with bl_encdata decrypted in SQL using DBPass. Fields are
    ''' filled only from rows of the one bl_gubun in the IN list that have code CInsurance; other
    ''' rows are read and skipped. Any exception, such as a failed query or a missing column, is
    ''' caught and ignored. BaseListR is then left as initialized or partly filled, and dt is not
    ''' disposed.
    ''' </summary>
    Public Sub BaseListDataRead()
        Dim istr As String
        Dim dt As DataTable
        Dim dR As DataRow

        ' A fresh instance on each call means values from an earlier load never survive, and
        ' Initialize runs before any row is read.
        BaseListR = New pelnodexVarSetup.clsVarSetup.BaseListRecord
        BaseListR.Initialize()
        Try
            ' The CASE in ORDER BY multiplies bl_code by 1 for gubun CFuseAdd so those codes sort
            ' numerically, with 2 before 10; other groups sort as text.
            istr = String.Format("
SELECT *, CAST(AES_DECRYPT(UNHEX(bl_encdata), '{0}') AS CHAR) encdata FROM baselist 
WHERE bl_gubun IN (
       '실손보험청구'
) 
ORDER BY bl_gubun, (case when bl_gubun = 'CFuseAdd' then bl_code*1 else bl_code end) ", DBPass)
            dt = pelnodexModCommon.modCommon.My_SELECT(pelnodexModCommon.modCommon.myCon, istr, pelnodexModCommon.modCommon.WSREC.DBDir)

            If dt.Rows.Count > 0 Then
                For Each dR In dt.Rows

                    ' Each text column goes through & "" before Trim, so a DBNull reads as an
                    ' empty string.
                    Dim Gubun As String = Trim(dR("bl_gubun") & "")
                    Dim Code As String = Trim(dR("bl_code") & "")
                    Dim myung As String = Trim(dR("bl_myung") & "")
                    Dim etc1 As String = Trim(dR("bl_etc1") & "")
                    Dim etc2 As String = Trim(dR("bl_etc2") & "")
                    Dim etc3 As String = Trim(dR("bl_etc3") & "")
                    Dim etc4 As String = Trim(dR("bl_etc4") & "")
                    Dim etc5 As String = Trim(dR("bl_etc5") & "")
                    Dim encdata = Trim(dR("encdata") & "")
                    Dim data As Byte() = Nothing

                    ' Guards against both a result set with no bl_blob column and a NULL value in
                    ' it, because casting DBNull to Byte() would throw.
                    If dR.Table.Columns.Contains("bl_blob") AndAlso Not dR.IsNull("bl_blob") Then
                        data = dR("bl_blob")
                    End If

                    ' Both gubun and code must match; a row with the same gubun but a different
                    ' code changes nothing.
                    If Gubun = "실손보험청구" AndAlso Code = "CInsurance" Then
                        BaseListR.실손보험청구.CIcorpName = myung
                        BaseListR.실손보험청구.CIGWdrive = etc1
                        BaseListR.실손보험청구.CIip = etc2
                        BaseListR.실손보험청구.CIport = etc3
                        BaseListR.실손보험청구.CIsms = etc4
                        BaseListR.실손보험청구.ClwaitTime = etc5
                        ' etc5 is kept whole in ClwaitTime and also split on "/", with the fourth
                        ' piece going to CIUse. For "a/b/c/d" Split gives four items and CIUse
                        ' becomes "d". With three or fewer pieces, including an empty etc5, CIUse
                        ' keeps the value set by Initialize.
                        Dim lwaitTime As String() = Split(etc5, "/")
                        If lwaitTime.Length > 3 Then
                            BaseListR.실손보험청구.CIUse = lwaitTime(3)
                        End If
                    End If
                Next


            End If
            dt.Dispose()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Plain field container with no constructor, so its strings start as Nothing and its amounts
    ''' as 0.
    ''' </summary>
    Friend Structure snChartInfoRecord
        Public itAuto As Double
        Public Check As String
        Public Saup As String
        Public Weibgu As String
        Public Chart As String
        Public Yuhyung As String
        Public Jinchal As String
        Public Suname As String
        Public Sex As String
        Public Age As String
        Public Ibymd As String
        Public bsCode As String
        Public Jumin As String
        Public Card As String
        Public checkNO As String
        Public cashYongGubun As String
        Public sPinYn As String
        Public Teymd As String
        Public depositKumak As Double
        Public advanceKumak As Double
        Public restKumak As Double
        Public careRest As Double
        Public itChamgo As String
        Public Jongbl As String
    End Structure

    ''' <summary>
    ''' Input and totals for one payment action, with JobGubun and btnGubun taking the numeric codes
    ''' noted beside them. Ilsu, Sunapgu and TongKumak are Strings here, although same-named fields
    ''' in other records are numeric or hold codes.
    ''' </summary>
    Friend Structure snBPayRecord
        Public JobGubun As Integer              '1: 신규 2: 수정 3: 삭제
        Public btnGubun As Integer              '1: 수납 2: 응급 3: 완료
        Public Saup As String
        Public Weibgu As String
        Public Chart As String
        Public Suname As String
        Public Yuhyung As String
        Public Jinchal As String
        Public drgCode As String
        Public bsCode As String
        Public Jongbl As String
        Public Snymd As String
        Public Symd As String
        Public Eymd As String
        Public Ilsu As String
        Public Gonghyu As String
        Public Sunapgu As String
        Public Magamgu As String
        Public Jymd As String
        Public JAuto As Double
        Public chongKumak As Double
        Public chungKumak As Double
        Public BoninKumak As Double
        Public bigupKumak As Double
        Public WonsunapKumak As Double
        Public Cash As Double
        Public Card As Double
        Public misuKumak As Double
        Public misuSayu As String
        Public dcKumak As Double
        Public dcSayu As String
        Public Hbymd As String
        Public hbkumak As Double
        Public hbSayu As String
        Public DutyYn As String
        Public GongAmt As Double
        Public Vat As Double
        Public MisuTot As Double
        Public cashYongKumak As Double
        Public cashYongGubun As String
        Public sPinYn As String
        Public sinbunNum As String
        Public NotNapbu As String
        Public Tongyn As String
        Public TongJangNum As String
        Public TongInname As String
        Public TongInymd As String
        Public TongBank As String
        Public TongAccount As String
        Public TongAcctName As String
        Public TongKumak As String
        Public KiCash As Double
        Public KiCard As Double
        Public kiMisu As Double
        Public KiDc As Double
        Public kiHb As Double
        Public KiCashYong As Double
        Public jangKumak As Double
        Public daebulKumak As Double
        Public SanghanKumak As Double
        Public all100 As Double
        Public Chong As Double
        Public bChung As Double
        Public aChong As Double
        Public bChong As Double
        Public jiwonKumak As Double
        Public pregKumak As Double
        Public pregBigup As Double
        Public drugMargin As Double
        Public sChong As Double
        Public User As String
        Public Chamgo As String
        Public CashAuth As Integer
        Public CardAuth As Boolean
        Public AuthMsg As Boolean
        Public AuthPrint As Boolean
        Public ComputerName As String
        Public RePrint As Integer
        Public CashYongNum As String
        Public advanceMinusKumak As Double
        Public addBigup As Integer
        Public notPayKumak As Double
        Public sdckumak As Double

    End Structure

    ''' <summary>
    ''' Plain record with no constructor; Auto is the only numeric field, and every string starts as
    ''' Nothing.
    ''' </summary>
    Public Structure YkRecord
        Public Auto As Integer
        Public Gubun As String
        Public GubunSubcode As String
        Public Chart As String
        Public Yuhyung As String
        Public ykYmd As String
        Public ykTime As String
        Public Suname As String
        Public Jumin As String
        Public dYmd As String
        Public dTime As String
        Public Jinchal As String
        Public ykName As String
        Public SayuCode As String
        Public Sayu As String
        Public Check As String
        Public UserName As String
        Public SayuGubun As String
        Public Etc1 As String   '연명치료중단일자
        Public Etc2 As String
        Public Etc3 As String
        Public Dc As String
        Public CancelDate As String
        Public DcDate As String
        Public CancelUser As String
        Public DcUser As String
        Public Incert As String
        Public Cancelcert As String
        Public Dccert As String
        Public Etc4 As String   '연명 논쟁시 사유
        Public Etc5 As String
        Public Etc6 As String
        Public Etc7 As String
        Public Etc8 As String
        Public Etc9 As String
        Public Etc10 As String
        Public Weibgu As String
    End Structure


    ''' <summary>
    ''' Every field is a String, including amounts such as AprvAmt and DcAmt, so callers must
    ''' convert them before doing arithmetic.
    ''' </summary>
    Public Structure LogPayTreatment
        Public jsonStr As String
        Public ApiName As String
        Public Chart As String
        Public RETcd As String
        Public AprvNo As String
        Public AprvYmd As String
        Public AprvTime As String
        Public AprvAmt As String
        Public DivMon As String
        Public AcquireCD As String
        Public CardNum As String
        Public Vanretmsg As String
        Public DcAmt As String
        Public custom1 As String
    End Structure

    ''' <summary>
    ''' Two string fields with no constructor, so both start as Nothing.
    ''' </summary>
    Public Structure GetJoinSvc
        Public AGREE_YN As String
        Public AGREE_DT As String

    End Structure

    Public Structure CancelData
        Public CANCEL_DT As String
        Public Custom1 As String
    End Structure

    ''' <summary>
    ''' The amount fields are Strings except sdckumak, which is a Double, and snbAuto is an Integer.
    ''' </summary>
    Public Structure SdRecord   '수동입력 NG임..
        Public Jinchal As String
        Public Weibgu As String
        Public DRname As String
        Public DRmyung As String
        Public DRcode As String
        Public sunapKumak As String
        Public boninKumak As String
        Public ChongKumak As String
        Public ChunguKumak As String
        Public BigupKumak As String
        Public Chart As String
        Public Suname As String
        Public sdYmd As String
        Public sdTime As String
        Public snbAuto As Integer
        Public sdckumak As Double
    End Structure

    ''' <summary>
    ''' SnNumber is a Double and SnAuto an Integer; every other field, including snKumak, is a
    ''' String.
    ''' </summary>
    Public Structure SnRecord   '수동입력 NG임..
        Public snYmd As String
        Public snTime As String
        Public snJinCD As String
        Public snJinName As String
        Public dRcd As String
        Public dRNm As String
        Public snKumak As String
        Public RcptST As String
        Public SnNumber As Double
        Public SnChart As String
        Public SnSaup As String
        Public SnAuto As Integer
        Public SnJymd As String
        Public SnYuhyung As String
        Public SnWeibgu As String
    End Structure

    ''' <summary>
    ''' Has the same name and amount fields as SdRecord, but with snbYmd, fymd and lymd in place of
    ''' sdYmd and sdTime.
    ''' </summary>
    Public Structure snbRecord
        Public Jinchal As String
        Public Weibgu As String
        Public DRname As String
        Public DRmyung As String
        Public DRcode As String
        Public sunapKumak As String
        Public boninKumak As String
        Public ChongKumak As String
        Public ChunguKumak As String
        Public BigupKumak As String
        Public Chart As String
        Public Suname As String
        Public snbYmd As String
        Public fymd As String
        Public lymd As String
        Public snbAuto As Integer
        Public Sdckumak As Double
    End Structure

    ''' <summary>
    ''' Single-field wrapper whose Address stays Nothing until it is set.
    ''' </summary>
    Structure URL
        Public Address As String
    End Structure


End Module
