' Copies one data row of amount columns into a modServer.HistorySN2 record and notes which amount
' groups hold anything other than "0". The row is read as 31 fixed groups, each of five text
' columns. Each group fills five matching fields of the record and sets one flag in a local array.
' A final pass turns the flags into a space-separated list of group indexes and a count. Both are
' added to the caller's ByRef variables, so the caller decides their starting values. The record
' itself is returned.
Option Strict Off
Option Explicit On

Imports System.Net.Mail
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.DataTableExtensions
Imports System.Security.Cryptography

Partial Public Class Server
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The row must contain every column named below. Reading a missing column raises an exception,
    ''' and so does a DBNull value, because CStr cannot convert it. The two ByRef arguments are
    ''' appended to and incremented, never reset. A caller that wants a fresh result must pass an
    ''' empty string and zero.
    ''' </summary>
    Private Function Hsn2ReadFromDR(ByVal dR As DataRow, ByRef hsn2str As String, ByRef hsn2int As Integer) As modServer.HistorySN2
        ' A new record is built on each call, so no data carries over between rows.
        Dim rtn As New modServer.HistorySN2
        ' Declared with upper bound 30, so it has 31 slots, indexes 0 to 30. There is one slot per
        ' group below, in the order the groups are read. A slot holds 1 when its group has a
        ' nonzero value and 0 otherwise.
        Dim arrC(30) As Integer

        ' Each group reads five columns in the same pattern: st_g plus the group name, the same
        ' with "chung" and "all" suffixes, st_b plus the name, and st_s_ plus the name. The values
        ' are stored as text, unconverted.
        rtn.gjin = CStr(dR("st_gjin"))
        rtn.gjinChung = CStr(dR("st_gjinchung"))
        rtn.gjinAll = CStr(dR("st_gjinall"))
        rtn.gjinBigup = CStr(dR("st_bjin"))
        rtn.gjinS = CStr(dR("st_s_jin"))
        ' The test compares text, not numbers. Only the exact string "0" counts as empty. A value
        ' such as "0.00", "00" or an empty string sets the flag. All five values are compared
        ' because Or does not short-circuit, but the comparisons have no side effects.
        If rtn.gjin <> "0" Or rtn.gjinChung <> "0" Or rtn.gjinAll <> "0" Or rtn.gjinBigup <> "0" Or rtn.gjinS <> "0" Then
            arrC(0) = 1
        Else
            ' The Else branch writes 0 explicitly even though a new Integer array already starts
            ' at zero. This keeps every slot's value visible at the point its group is tested.
            arrC(0) = 0
        End If

        ' Group index 1. From here each group takes the next array slot in reading order.
        rtn.gib = CStr(dR("st_gib"))
        rtn.gibChung = CStr(dR("st_gibchung"))
        rtn.gibAll = CStr(dR("st_giball"))
        rtn.gibBigup = CStr(dR("st_bib"))
        rtn.gibS = CStr(dR("st_s_ib"))
        If rtn.gib <> "0" Or rtn.gibChung <> "0" Or rtn.gibAll <> "0" Or rtn.gibBigup <> "0" Or rtn.gibS <> "0" Then
            arrC(1) = 1
        Else
            arrC(1) = 0
        End If

        ' Group index 2. The st_b and st_s_ columns drop the leading g of the group name, here
        ' st_bib1 and st_s_ib1.
        rtn.gib1 = CStr(dR("st_gib1"))
        rtn.gib1Chung = CStr(dR("st_gib1chung"))
        rtn.gib1All = CStr(dR("st_gib1all"))
        rtn.gib1Bigup = CStr(dR("st_bib1"))
        rtn.gib1S = CStr(dR("st_s_ib1"))
        If rtn.gib1 <> "0" Or rtn.gib1Chung <> "0" Or rtn.gib1All <> "0" Or rtn.gib1Bigup <> "0" Or rtn.gib1S <> "0" Then
            arrC(2) = 1
        Else
            arrC(2) = 0
        End If

        ' Group index 3. The record field for the st_bib2 column is spelled gib2bigup in lower
        ' case, unlike its neighbours. Field names must be used exactly as HistorySN2 declares
        ' them.
        rtn.gib2 = CStr(dR("st_gib2"))
        rtn.gib2Chung = CStr(dR("st_gib2chung"))
        rtn.gib2All = CStr(dR("st_gib2all"))
        rtn.gib2bigup = CStr(dR("st_bib2"))
        rtn.gib2S = CStr(dR("st_s_ib2"))
        If rtn.gib2 <> "0" Or rtn.gib2Chung <> "0" Or rtn.gib2All <> "0" Or rtn.gib2bigup <> "0" Or rtn.gib2S <> "0" Then
            arrC(3) = 1
        Else
            arrC(3) = 0
        End If

        rtn.gdiet = CStr(dR("st_gdiet"))
        rtn.gdietChung = CStr(dR("st_gdietchung"))
        rtn.gdietAll = CStr(dR("st_gdietall"))
        rtn.gdietBigup = CStr(dR("st_bdiet"))
        rtn.gdietS = CStr(dR("st_s_diet"))
        If rtn.gdiet <> "0" Or rtn.gdietChung <> "0" Or rtn.gdietAll <> "0" Or rtn.gdietBigup <> "0" Or rtn.gdietS <> "0" Then
            arrC(4) = 1
        Else
            arrC(4) = 0
        End If

        ' Group index 5 reads the toyak2 columns before group index 6 reads toyak1. The array
        ' order follows this reading order, not the numeric suffix.
        rtn.gtoyak2 = CStr(dR("st_gtoyak2"))
        rtn.gtoyak2Chung = CStr(dR("st_gtoyak2chung"))
        rtn.gtoyak2All = CStr(dR("st_gtoyak2all"))
        rtn.gtoyak2Bigup = CStr(dR("st_btoyak2"))
        rtn.gtoyak2S = CStr(dR("st_s_toyak2"))
        If rtn.gtoyak2 <> "0" Or rtn.gtoyak2Chung <> "0" Or rtn.gtoyak2All <> "0" Or rtn.gtoyak2Bigup <> "0" Or rtn.gtoyak2S <> "0" Then
            arrC(5) = 1
        Else
            arrC(5) = 0
        End If

        rtn.gtoyak1 = CStr(dR("st_gtoyak1"))
        rtn.gtoyak1Chung = CStr(dR("st_gtoyak1chung"))
        rtn.gtoyak1All = CStr(dR("st_gtoyak1all"))
        rtn.gtoyak1Bigup = CStr(dR("st_btoyak1"))
        rtn.gtoyak1S = CStr(dR("st_s_toyak1"))
        If rtn.gtoyak1 <> "0" Or rtn.gtoyak1Chung <> "0" Or rtn.gtoyak1All <> "0" Or rtn.gtoyak1Bigup <> "0" Or rtn.gtoyak1S <> "0" Then
            arrC(6) = 1
        Else
            arrC(6) = 0
        End If

        ' Group indexes 7 and 8 repeat the same pattern: jusa2 is read before jusa1.
        rtn.gJusa2 = CStr(dR("st_gjusa2"))
        rtn.gJusa2Chung = CStr(dR("st_gjusa2chung"))
        rtn.gJusa2All = CStr(dR("st_gjusa2all"))
        rtn.gJusa2Bigup = CStr(dR("st_bjusa2"))
        rtn.gJusa2S = CStr(dR("st_s_jusa2"))
        If rtn.gJusa2 <> "0" Or rtn.gJusa2Chung <> "0" Or rtn.gJusa2All <> "0" Or rtn.gJusa2Bigup <> "0" Or rtn.gJusa2S <> "0" Then
            arrC(7) = 1
        Else
            arrC(7) = 0
        End If

        rtn.gJusa1 = CStr(dR("st_gjusa1"))
        rtn.gJusa1Chung = CStr(dR("st_gjusa1chung"))
        rtn.gJusa1All = CStr(dR("st_gjusa1all"))
        rtn.gJusa1Bigup = CStr(dR("st_bjusa1"))
        rtn.gJusa1S = CStr(dR("st_s_jusa1"))
        If rtn.gJusa1 <> "0" Or rtn.gJusa1Chung <> "0" Or rtn.gJusa1All <> "0" Or rtn.gJusa1Bigup <> "0" Or rtn.gJusa1S <> "0" Then
            arrC(8) = 1
        Else
            arrC(8) = 0
        End If

        rtn.gMachi = CStr(dR("st_gmachi"))
        rtn.gMachiChung = CStr(dR("st_gmachichung"))
        rtn.gMachiAll = CStr(dR("st_gmachiall"))
        rtn.gMachiBigup = CStr(dR("st_bmachi"))
        rtn.gMachiS = CStr(dR("st_s_machi"))
        If rtn.gMachi <> "0" Or rtn.gMachiChung <> "0" Or rtn.gMachiAll <> "0" Or rtn.gMachiBigup <> "0" Or rtn.gMachiS <> "0" Then
            arrC(9) = 1
        Else
            arrC(9) = 0
        End If

        rtn.gsusul = CStr(dR("st_gsusul"))
        rtn.gsusulChung = CStr(dR("st_gsusulchung"))
        rtn.gsusulAll = CStr(dR("st_gsusulall"))
        rtn.gsusulBigup = CStr(dR("st_bsusul"))
        rtn.gsusulS = CStr(dR("st_s_susul"))
        If rtn.gsusul <> "0" Or rtn.gsusulChung <> "0" Or rtn.gsusulAll <> "0" Or rtn.gsusulBigup <> "0" Or rtn.gsusulS <> "0" Then
            arrC(10) = 1
        Else
            arrC(10) = 0
        End If

        rtn.gLab = CStr(dR("st_glab"))
        rtn.gLabChung = CStr(dR("st_glabchung"))
        rtn.gLabAll = CStr(dR("st_glaball"))
        rtn.gLabBigup = CStr(dR("st_blab"))
        rtn.gLabS = CStr(dR("st_s_lab"))
        If rtn.gLab <> "0" Or rtn.gLabChung <> "0" Or rtn.gLabAll <> "0" Or rtn.gLabBigup <> "0" Or rtn.gLabS <> "0" Then
            arrC(11) = 1
        Else
            arrC(11) = 0
        End If

        ' Group index 12, followed by index 13 for the xraychiryo columns. Both groups use their
        ' own five columns, so the two flags are set independently.
        rtn.gXray = CStr(dR("st_gxray"))
        rtn.gXrayChung = CStr(dR("st_gxraychung"))
        rtn.gXrayAll = CStr(dR("st_gxrayall"))
        rtn.gXrayBigup = CStr(dR("st_bxray"))
        rtn.gXrayS = CStr(dR("st_s_xray"))
        If rtn.gXray <> "0" Or rtn.gXrayChung <> "0" Or rtn.gXrayAll <> "0" Or rtn.gXrayBigup <> "0" Or rtn.gXrayS <> "0" Then
            arrC(12) = 1
        Else
            arrC(12) = 0
        End If

        rtn.gXrayChiryo = CStr(dR("st_gxraychiryo"))
        rtn.gXrayChiryoChung = CStr(dR("st_gxraychiryochung"))
        rtn.gXrayChiryoAll = CStr(dR("st_gxraychiryoall"))
        rtn.gXrayChiryoBigup = CStr(dR("st_bxraychiryo"))
        rtn.gXrayChiryoS = CStr(dR("st_s_xraychiryo"))
        If rtn.gXrayChiryo <> "0" Or rtn.gXrayChiryoChung <> "0" Or rtn.gXrayChiryoAll <> "0" Or rtn.gXrayChiryoBigup <> "0" Or rtn.gXrayChiryoS <> "0" Then
            arrC(13) = 1
        Else
            arrC(13) = 0
        End If

        rtn.gJaeryo = CStr(dR("st_gjaeryo"))
        rtn.gJaeryoChung = CStr(dR("st_gjaeryochung"))
        rtn.gJaeryoAll = CStr(dR("st_gjaeryoall"))
        rtn.gJaeryoBigup = CStr(dR("st_bjaeryo"))
        rtn.gJaeryoS = CStr(dR("st_s_jaeryo"))
        If rtn.gJaeryo <> "0" Or rtn.gJaeryoChung <> "0" Or rtn.gJaeryoAll <> "0" Or rtn.gJaeryoBigup <> "0" Or rtn.gJaeryoS <> "0" Then
            arrC(14) = 1
        Else
            arrC(14) = 0
        End If

        rtn.giHak = CStr(dR("st_gihak"))
        rtn.giHakChung = CStr(dR("st_gihakchung"))
        rtn.giHakAll = CStr(dR("st_gihakall"))
        rtn.giHakBigup = CStr(dR("st_bihak"))
        rtn.giHakS = CStr(dR("st_s_ihak"))
        If rtn.giHak <> "0" Or rtn.giHakChung <> "0" Or rtn.giHakAll <> "0" Or rtn.giHakBigup <> "0" Or rtn.giHakS <> "0" Then
            arrC(15) = 1
        Else
            arrC(15) = 0
        End If

        rtn.gJong = CStr(dR("st_gjong"))
        rtn.gJongChung = CStr(dR("st_gjongchung"))
        rtn.gJongAll = CStr(dR("st_gjongall"))
        rtn.gJongBigup = CStr(dR("st_bjong"))
        rtn.gJongS = CStr(dR("st_s_jong"))
        If rtn.gJong <> "0" Or rtn.gJongChung <> "0" Or rtn.gJongAll <> "0" Or rtn.gJongBigup <> "0" Or rtn.gJongS <> "0" Then
            arrC(16) = 1
        Else
            arrC(16) = 0
        End If

        rtn.gBlood = CStr(dR("st_gblood"))
        rtn.gBloodChung = CStr(dR("st_gbloodchung"))
        rtn.gBloodAll = CStr(dR("st_gbloodall"))
        rtn.gBloodBigup = CStr(dR("st_bblood"))
        rtn.gBloodS = CStr(dR("st_s_blood"))
        If rtn.gBlood <> "0" Or rtn.gBloodChung <> "0" Or rtn.gBloodAll <> "0" Or rtn.gBloodBigup <> "0" Or rtn.gBloodS <> "0" Then
            arrC(17) = 1
        Else
            arrC(17) = 0
        End If

        ' Group index 18. Its fifth field is spelled gHAnMulriS, with a capital A, matching the
        ' record's declaration.
        rtn.gHanMulri = CStr(dR("st_ghanmulri"))
        rtn.gHanMulriChung = CStr(dR("st_ghanmulrichung"))
        rtn.gHanMulriAll = CStr(dR("st_ghanmulriall"))
        rtn.gHanMulriBigup = CStr(dR("st_bhanmulri"))
        rtn.gHAnMulriS = CStr(dR("st_s_hanmulri"))
        If rtn.gHanMulri <> "0" Or rtn.gHanMulriChung <> "0" Or rtn.gHanMulriAll <> "0" Or rtn.gHanMulriBigup <> "0" Or rtn.gHAnMulriS <> "0" Then
            arrC(18) = 1
        Else
            arrC(18) = 0
        End If

        rtn.gHanChupyak = CStr(dR("st_ghanchupyak"))
        rtn.gHanChupyakChung = CStr(dR("st_ghanchupyakchung"))
        rtn.gHanChupyakAll = CStr(dR("st_ghanchupyakall"))
        rtn.gHanChupyakBigup = CStr(dR("st_bhanchupyak"))
        rtn.gHanChupyakS = CStr(dR("st_s_hanchupyak"))
        If rtn.gHanChupyak <> "0" Or rtn.gHanChupyakChung <> "0" Or rtn.gHanChupyakAll <> "0" Or rtn.gHanChupyakBigup <> "0" Or rtn.gHanChupyakS <> "0" Then
            arrC(19) = 1
        Else
            arrC(19) = 0
        End If

        ' Group indexes 20 through 23 cover the ct, mri, pet and sono columns, each in the
        ' standard five-column pattern.
        rtn.gCt = CStr(dR("st_gct"))
        rtn.gCtChung = CStr(dR("st_gctchung"))
        rtn.gCtAll = CStr(dR("st_gctall"))
        rtn.gCtBigup = CStr(dR("st_bct"))
        rtn.gCtS = CStr(dR("st_s_ct"))
        If rtn.gCt <> "0" Or rtn.gCtChung <> "0" Or rtn.gCtAll <> "0" Or rtn.gCtBigup <> "0" Or rtn.gCtS <> "0" Then
            arrC(20) = 1
        Else
            arrC(20) = 0
        End If

        rtn.gMRI = CStr(dR("st_gmri"))
        rtn.gMRIChung = CStr(dR("st_gmrichung"))
        rtn.gMRIAll = CStr(dR("st_gmriall"))
        rtn.gMRIBigup = CStr(dR("st_bmri"))
        rtn.gMRIS = CStr(dR("st_s_mri"))
        If rtn.gMRI <> "0" Or rtn.gMRIChung <> "0" Or rtn.gMRIAll <> "0" Or rtn.gMRIBigup <> "0" Or rtn.gMRIS <> "0" Then
            arrC(21) = 1
        Else
            arrC(21) = 0
        End If

        rtn.gPet = CStr(dR("st_gpet"))
        rtn.gPetChung = CStr(dR("st_gpetchung"))
        rtn.gPetAll = CStr(dR("st_gpetall"))
        rtn.gPetBigup = CStr(dR("st_bpet"))
        rtn.gPetS = CStr(dR("st_s_pet"))
        If rtn.gPet <> "0" Or rtn.gPetChung <> "0" Or rtn.gPetAll <> "0" Or rtn.gPetBigup <> "0" Or rtn.gPetS <> "0" Then
            arrC(22) = 1
        Else
            arrC(22) = 0
        End If

        rtn.gSono = CStr(dR("st_gsono"))
        rtn.gSonoChung = CStr(dR("st_gsonochung"))
        rtn.gSonoAll = CStr(dR("st_gsonoall"))
        rtn.gSonoBigup = CStr(dR("st_bsono"))
        rtn.gSonoS = CStr(dR("st_s_sono"))
        If rtn.gSono <> "0" Or rtn.gSonoChung <> "0" Or rtn.gSonoAll <> "0" Or rtn.gSonoBigup <> "0" Or rtn.gSonoS <> "0" Then
            arrC(23) = 1
        Else
            arrC(23) = 0
        End If

        rtn.gKita = CStr(dR("st_gkita"))
        rtn.gKitaChung = CStr(dR("st_gkitachung"))
        rtn.gKitaAll = CStr(dR("st_gkitaall"))
        rtn.gKitaBigup = CStr(dR("st_bkita"))
        rtn.gKitaS = CStr(dR("st_s_kita"))
        If rtn.gKita <> "0" Or rtn.gKitaChung <> "0" Or rtn.gKitaAll <> "0" Or rtn.gKitaBigup <> "0" Or rtn.gKitaS <> "0" Then
            arrC(24) = 1
        Else
            arrC(24) = 0
        End If

        rtn.gBo = CStr(dR("st_gbo"))
        rtn.gBoChung = CStr(dR("st_gbochung"))
        rtn.gBoAll = CStr(dR("st_gboall"))
        rtn.gBoBigup = CStr(dR("st_bbo"))
        rtn.gBoS = CStr(dR("st_s_bo"))
        If rtn.gBo <> "0" Or rtn.gBoChung <> "0" Or rtn.gBoAll <> "0" Or rtn.gBoBigup <> "0" Or rtn.gBoS <> "0" Then
            arrC(25) = 1
        Else
            arrC(25) = 0
        End If

        rtn.gBelow = CStr(dR("st_gbelow"))
        rtn.gBelowChung = CStr(dR("st_gbelowchung"))
        rtn.gBelowAll = CStr(dR("st_gbelowall"))
        rtn.gBelowBigup = CStr(dR("st_bbelow"))
        rtn.gBelowS = CStr(dR("st_s_below"))
        If rtn.gBelow <> "0" Or rtn.gBelowChung <> "0" Or rtn.gBelowAll <> "0" Or rtn.gBelowBigup <> "0" Or rtn.gBelowS <> "0" Then
            arrC(26) = 1
        Else
            arrC(26) = 0
        End If

        rtn.gNp = CStr(dR("st_gnp"))
        rtn.gNpChung = CStr(dR("st_gnpchung"))
        rtn.gNpAll = CStr(dR("st_gnpall"))
        rtn.gNpBigup = CStr(dR("st_bnp"))
        rtn.gNpS = CStr(dR("st_s_np"))
        If rtn.gNp <> "0" Or rtn.gNpChung <> "0" Or rtn.gNpAll <> "0" Or rtn.gNpBigup <> "0" Or rtn.gNpS <> "0" Then
            arrC(27) = 1
        Else
            arrC(27) = 0
        End If

        ' Group index 28. The column names here mix upper and lower case, while the st_s_ column
        ' is all lower case. A DataRow name lookup falls back to a case-insensitive match when no
        ' exact match exists, so both forms resolve if the table holds a single such column.
        rtn.gLdrgChong = CStr(dR("st_gldrgChong"))
        rtn.gLdrgChongChung = CStr(dR("st_gldrgChongchung"))
        rtn.gLdrgChongAll = CStr(dR("st_gldrgChongall"))
        rtn.gLdrgChongBigup = CStr(dR("st_bldrgChong"))
        rtn.gLdrgChongS = CStr(dR("st_s_ldrgchong"))
        If rtn.gLdrgChong <> "0" Or rtn.gLdrgChongChung <> "0" Or rtn.gLdrgChongAll <> "0" Or rtn.gLdrgChongBigup <> "0" Or rtn.gLdrgChongS <> "0" Then
            arrC(28) = 1
        Else
            arrC(28) = 0
        End If

        rtn.gWdrg = CStr(dR("st_gwdrg"))
        rtn.gWdrgChung = CStr(dR("st_gwdrgchung"))
        rtn.gWdrgAll = CStr(dR("st_gwdrgall"))
        rtn.gWdrgBigup = CStr(dR("st_bwdrg"))
        rtn.gWdrgS = CStr(dR("st_s_wdrg"))
        If rtn.gWdrg <> "0" Or rtn.gWdrgChung <> "0" Or rtn.gWdrgAll <> "0" Or rtn.gWdrgBigup <> "0" Or rtn.gWdrgS <> "0" Then
            arrC(29) = 1
        Else
            arrC(29) = 0
        End If

        ' Group index 30 is the last slot arrC can hold. Adding a group means raising the array
        ' bound and the loop limit together. Otherwise the new slot index is out of range.
        rtn.gDRG = CStr(dR("st_gdrg"))
        rtn.gDRGChung = CStr(dR("st_gdrgchung"))
        rtn.gDRGAll = CStr(dR("st_gdrgall"))
        rtn.gDRGBigup = CStr(dR("st_bdrg"))
        rtn.gDRGS = CStr(dR("st_s_drg"))
        If rtn.gDRG <> "0" Or rtn.gDRGChung <> "0" Or rtn.gDRGAll <> "0" Or rtn.gDRGBigup <> "0" Or rtn.gDRGS <> "0" Then
            arrC(30) = 1
        Else
            arrC(30) = 0
        End If

        ' Scans the flags in index order, so the output list is always ascending.
        For i As Integer = 0 To 30
            If arrC(i) = 1 Then
                ' Each flagged index is followed by a space, which leaves a trailing space in the
                ' string. For example, if only groups 0 and 12 have nonzero values and the caller
                ' passed an empty string, hsn2str becomes "0 12 ".
                hsn2str = hsn2str & CStr(i) & " "
                ' Counts flagged groups on top of the caller's starting value. In the example
                ' above, a caller that passed 0 gets 2. A caller that passed 3 gets 5.
                hsn2int += 1
            End If
        Next

        ' The returned record holds all 155 text values, including the groups whose values are all
        ' "0". The flag list only summarizes which groups are nonzero; it filters nothing out of
        ' the record.
        Return rtn
    End Function

End Class
