' Turns a receipt line index, given as the text "0" through "30", into a category code and fills
' the caller's variables with that category's display name and five amounts. Every value comes
' from SnHistory2, which this file only reads and never assigns, so the caller must fill it before
' calling. The whole mapping is one Select Case: the returned code names the row, and the ByRef
' outputs carry its figures. Option Strict Off lets the amount fields and the rounded results be
' assigned to String parameters through implicit conversion.
Option Strict Off
Option Explicit On

Imports pelnodexCalculateStructure.modServer
Imports pelnodexModCommon.modCommon
Imports Newtonsoft.Json
Imports pelnodexLogs
Imports pelnodexVarSetup.modVariable

Partial Public Class Server
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' The code is a String but is returned as Object, so callers that compare or concatenate it
    ''' rely on late binding. The six ByRef parameters are overwritten only when the index matches.
    ''' On any other input they keep whatever the caller passed in, so a caller that reuses
    ''' variables across calls should check for an empty code before trusting them.
    ''' </summary>
    Private Function Hsn2HangmokChg(code As String,
                              ByRef CodeNM As String,
                              ByRef OwnAmt As String,
                              ByRef InsurerAmt As String,
                              ByRef AllOwnAmt As String,
                              ByRef SpcAmt As String,
                              ByRef SpcExAmt As String) As Object
        ' Starts empty, so an unmatched index returns an empty code, which is the only sign that
        ' no category was found.
        Dim tmpRst As String = ""
        ' The index is compared as whole text, so "01" or " 1" does not match case "1" and falls
        ' through to the empty result.
        Select Case code
            ' Each case uses one field family. OwnAmt takes the base field, InsurerAmt the Chung
            ' variant, AllOwnAmt the All variant, SpcAmt the S variant and SpcExAmt the Bigup
            ' variant. In cases "0" to "13", "24" and "26", the last two go through Val and then
            ' RoundD, so text that does not start with a number becomes 0 before rounding.
            Case "0"
                tmpRst = "C01" : CodeNM = "진찰료" : OwnAmt = SnHistory2.gjin : InsurerAmt = SnHistory2.gjinChung : AllOwnAmt = SnHistory2.gjinAll : SpcAmt = RoundD(Val(SnHistory2.gjinS)) : SpcExAmt = RoundD(Val(SnHistory2.gjinBigup))
            Case "1"
                tmpRst = "C02" : CodeNM = "입원료" : OwnAmt = SnHistory2.gib : InsurerAmt = SnHistory2.gibChung : AllOwnAmt = SnHistory2.gibAll : SpcAmt = RoundD(Val(SnHistory2.gibS)) : SpcExAmt = RoundD(Val(SnHistory2.gibBigup))
            ' Codes do not advance by one per index. Indices "2" and "3" give the sub-codes "C021"
            ' and "C022" under C02. So "4" gives "C03", not "C05", and from "4" through "17" index
            ' n maps to code number n minus 1, e.g. "10" gives "C09".
            Case "2"
                tmpRst = "C021" : CodeNM = "입원료1인실" : OwnAmt = SnHistory2.gib1 : InsurerAmt = SnHistory2.gib1Chung : AllOwnAmt = SnHistory2.gib1All : SpcAmt = RoundD(Val(SnHistory2.gib1S)) : SpcExAmt = RoundD(Val(SnHistory2.gib1Bigup))
            Case "3"
                tmpRst = "C022" : CodeNM = "입원료2,3인실" : OwnAmt = SnHistory2.gib2 : InsurerAmt = SnHistory2.gib2Chung : AllOwnAmt = SnHistory2.gib2All : SpcAmt = RoundD(Val(SnHistory2.gib2S)) : SpcExAmt = RoundD(Val(SnHistory2.gib2bigup))
            Case "4"
                tmpRst = "C03" : CodeNM = "식대" : OwnAmt = SnHistory2.gdiet : InsurerAmt = SnHistory2.gdietChung : AllOwnAmt = SnHistory2.gdietAll : SpcAmt = RoundD(Val(SnHistory2.gdietS)) : SpcExAmt = RoundD(Val(SnHistory2.gdietBigup))
            Case "5"
                tmpRst = "C04" : CodeNM = "투약조제(행위료)" : OwnAmt = SnHistory2.gtoyak2 : InsurerAmt = SnHistory2.gtoyak2Chung : AllOwnAmt = SnHistory2.gtoyak2All : SpcAmt = RoundD(Val(SnHistory2.gtoyak2S)) : SpcExAmt = RoundD(Val(SnHistory2.gtoyak2Bigup))
            Case "6"
                tmpRst = "C05" : CodeNM = "투약조제(약품료)" : OwnAmt = SnHistory2.gtoyak1 : InsurerAmt = SnHistory2.gtoyak1Chung : AllOwnAmt = SnHistory2.gtoyak1All : SpcAmt = RoundD(Val(SnHistory2.gtoyak1S)) : SpcExAmt = RoundD(Val(SnHistory2.gtoyak1Bigup))
            Case "7"
                tmpRst = "C06" : CodeNM = "주사료(행위료)" : OwnAmt = SnHistory2.gJusa2 : InsurerAmt = SnHistory2.gJusa2Chung : AllOwnAmt = SnHistory2.gJusa2All : SpcAmt = RoundD(Val(SnHistory2.gJusa2S)) : SpcExAmt = RoundD(Val(SnHistory2.gJusa2Bigup))
            Case "8"
                tmpRst = "C07" : CodeNM = "주사료(약품료)" : OwnAmt = SnHistory2.gJusa1 : InsurerAmt = SnHistory2.gJusa1Chung : AllOwnAmt = SnHistory2.gJusa1All : SpcAmt = RoundD(Val(SnHistory2.gJusa1S)) : SpcExAmt = RoundD(Val(SnHistory2.gJusa1Bigup))
            Case "9"
                tmpRst = "C08" : CodeNM = "마취료" : OwnAmt = SnHistory2.gMachi : InsurerAmt = SnHistory2.gMachiChung : AllOwnAmt = SnHistory2.gMachiAll : SpcAmt = RoundD(Val(SnHistory2.gMachiS)) : SpcExAmt = RoundD(Val(SnHistory2.gMachiBigup))
            Case "10"
                tmpRst = "C09" : CodeNM = "처치수술" : OwnAmt = SnHistory2.gsusul : InsurerAmt = SnHistory2.gsusulChung : AllOwnAmt = SnHistory2.gsusulAll : SpcAmt = RoundD(Val(SnHistory2.gsusulS)) : SpcExAmt = RoundD(Val(SnHistory2.gsusulBigup))
            Case "11"
                tmpRst = "C10" : CodeNM = "검사료" : OwnAmt = SnHistory2.gLab : InsurerAmt = SnHistory2.gLabChung : AllOwnAmt = SnHistory2.gLabAll : SpcAmt = RoundD(Val(SnHistory2.gLabS)) : SpcExAmt = RoundD(Val(SnHistory2.gLabBigup))
            Case "12"
                tmpRst = "C11" : CodeNM = "영상진단료" : OwnAmt = SnHistory2.gXray : InsurerAmt = SnHistory2.gXrayChung : AllOwnAmt = SnHistory2.gXrayAll : SpcAmt = RoundD(Val(SnHistory2.gXrayS)) : SpcExAmt = RoundD(Val(SnHistory2.gXrayBigup))
            Case "13"
                tmpRst = "C12" : CodeNM = "방사선치료료" : OwnAmt = SnHistory2.gXrayChiryo : InsurerAmt = SnHistory2.gXrayChiryoChung : AllOwnAmt = SnHistory2.gXrayChiryoAll : SpcAmt = RoundD(Val(SnHistory2.gXrayChiryoS)) : SpcExAmt = RoundD(Val(SnHistory2.gXrayChiryoBigup))
            ' From this case on, SpcAmt and SpcExAmt are copied straight from the S and Bigup
            ' fields without Val or RoundD, except in cases "24" and "26". A non-numeric field
            ' here reaches the caller unchanged instead of becoming 0.
            Case "14"
                tmpRst = "C13" : CodeNM = "치료재료대" : OwnAmt = SnHistory2.gJaeryo : InsurerAmt = SnHistory2.gJaeryoChung : AllOwnAmt = SnHistory2.gJaeryoAll : SpcAmt = SnHistory2.gJaeryoS : SpcExAmt = SnHistory2.gJaeryoBigup
            Case "15"
                tmpRst = "C14" : CodeNM = "재활물리치료료" : OwnAmt = SnHistory2.giHak : InsurerAmt = SnHistory2.giHakChung : AllOwnAmt = SnHistory2.giHakAll : SpcAmt = SnHistory2.giHakS : SpcExAmt = SnHistory2.giHakBigup
            Case "16"
                tmpRst = "C15" : CodeNM = "정신요법료" : OwnAmt = SnHistory2.gJong : InsurerAmt = SnHistory2.gJongChung : AllOwnAmt = SnHistory2.gJongAll : SpcAmt = SnHistory2.gJongS : SpcExAmt = SnHistory2.gJongBigup
            Case "17"
                tmpRst = "C16" : CodeNM = "전혈 및 혈액성분제제" : OwnAmt = SnHistory2.gBlood : InsurerAmt = SnHistory2.gBloodChung : AllOwnAmt = SnHistory2.gBloodAll : SpcAmt = SnHistory2.gBloodS : SpcExAmt = SnHistory2.gBloodBigup
            ' Indices "18" to "30" switch to the K, S, D and Z code prefixes, each numbered from
            ' 01 on its own.
            Case "18"
                tmpRst = "K01" : CodeNM = "한방물리요법료" : OwnAmt = SnHistory2.gHanMulri : InsurerAmt = SnHistory2.gHanMulriChung : AllOwnAmt = SnHistory2.gHanMulriAll : SpcAmt = SnHistory2.gHAnMulriS : SpcExAmt = SnHistory2.gHanMulriBigup
            Case "19"
                tmpRst = "K02" : CodeNM = "첩약" : OwnAmt = SnHistory2.gHanChupyak : InsurerAmt = SnHistory2.gHanChupyakChung : AllOwnAmt = SnHistory2.gHanChupyakAll : SpcAmt = SnHistory2.gHanChupyakS : SpcExAmt = SnHistory2.gHanChupyakBigup
            Case "20"
                tmpRst = "S01" : CodeNM = "CT진단료" : OwnAmt = SnHistory2.gCt : InsurerAmt = SnHistory2.gCtChung : AllOwnAmt = SnHistory2.gCtAll : SpcAmt = SnHistory2.gCtS : SpcExAmt = SnHistory2.gCtBigup
            Case "21"
                tmpRst = "S02" : CodeNM = "MRI진단료" : OwnAmt = SnHistory2.gMRI : InsurerAmt = SnHistory2.gMRIChung : AllOwnAmt = SnHistory2.gMRIAll : SpcAmt = SnHistory2.gMRIS : SpcExAmt = SnHistory2.gMRIBigup
            Case "22"
                tmpRst = "S03" : CodeNM = "PET진단료" : OwnAmt = SnHistory2.gPet : InsurerAmt = SnHistory2.gPetChung : AllOwnAmt = SnHistory2.gPetAll : SpcAmt = SnHistory2.gPetS : SpcExAmt = SnHistory2.gPetBigup
            Case "23"
                tmpRst = "S04" : CodeNM = "초음파진단료" : OwnAmt = SnHistory2.gSono : InsurerAmt = SnHistory2.gSonoChung : AllOwnAmt = SnHistory2.gSonoAll : SpcAmt = SnHistory2.gSonoS : SpcExAmt = SnHistory2.gSonoBigup
            ' This index yields "S06" right after "S04" from index "22". No index in this function
            ' produces "S05".
            Case "24"
                tmpRst = "S06" : CodeNM = "기타" : OwnAmt = SnHistory2.gKita : InsurerAmt = SnHistory2.gKitaChung : AllOwnAmt = SnHistory2.gKitaAll : SpcAmt = RoundD(Val(SnHistory2.gKitaS)) : SpcExAmt = RoundD(Val(SnHistory2.gKitaBigup))
            Case "25"
                tmpRst = "D01" : CodeNM = "보철료" : OwnAmt = SnHistory2.gBo : InsurerAmt = SnHistory2.gBoChung : AllOwnAmt = SnHistory2.gBoAll : SpcAmt = SnHistory2.gBoS : SpcExAmt = SnHistory2.gBoBigup
            Case "26"
                tmpRst = "Z01" : CodeNM = "선별급여" : OwnAmt = SnHistory2.gBelow : InsurerAmt = SnHistory2.gBelowChung : AllOwnAmt = SnHistory2.gBelowAll : SpcAmt = RoundD(Val(SnHistory2.gBelowS)) : SpcExAmt = RoundD(Val(SnHistory2.gBelowBigup))
            Case "27"
                tmpRst = "Z02" : CodeNM = "65세이상 등 정액" : OwnAmt = SnHistory2.gNp : InsurerAmt = SnHistory2.gNpChung : AllOwnAmt = SnHistory2.gNpAll : SpcAmt = SnHistory2.gNpS : SpcExAmt = SnHistory2.gNpBigup
            Case "28"
                tmpRst = "Z03" : CodeNM = "정액수가(요양병원)" : OwnAmt = SnHistory2.gLdrgChong : InsurerAmt = SnHistory2.gLdrgChongChung : AllOwnAmt = SnHistory2.gLdrgChongAll : SpcAmt = SnHistory2.gLdrgChongS : SpcExAmt = SnHistory2.gLdrgChongBigup
            Case "29"
                tmpRst = "Z04" : CodeNM = "정액수가(완화의료)" : OwnAmt = SnHistory2.gWdrg : InsurerAmt = SnHistory2.gWdrgChung : AllOwnAmt = SnHistory2.gWdrgAll : SpcAmt = SnHistory2.gWdrgS : SpcExAmt = SnHistory2.gWdrgBigup
            Case "30"
                ' Last mapped index. "31" or any higher value falls through with no case matched.
                tmpRst = "Z05" : CodeNM = "포괄수가" : OwnAmt = SnHistory2.gDRG : InsurerAmt = SnHistory2.gDRGChung : AllOwnAmt = SnHistory2.gDRGAll : SpcAmt = SnHistory2.gDRGS : SpcExAmt = SnHistory2.gDRGBigup
        End Select
        ' For any unmatched index this is still the empty string set above, and every ByRef output
        ' is left as the caller supplied it.
        Return tmpRst
    End Function
End Class
