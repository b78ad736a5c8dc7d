''' <summary>
''' The maker's shared records: the signed-in user and the baselist settings groups.
''' </summary>
Public Class clsVarSetup

    Public Structure userRecord
        Public ID As String
        Public aInsert As String
        Public aDelete As String
        Public aSelect As String
        Public aUpdate As String
        Public All As String
    End Structure

    Public Structure BaseListRecord
        Public 실손보험청구 As 실손보험청구Record
        Public 접수실 As 접수실Record

        ''' <summary>
        ''' Gives every field of both groups a value instead of Nothing: empty strings everywhere,
        ''' except CIUse, which starts as "N".
        ''' </summary>
        Public Sub Initialize()
            실손보험청구 = New 실손보험청구Record With {.CIcorpName = "", .CIGWdrive = "", .CIip = "", .CIport = "", .CIsms = "", .ClwaitTime = "", .CIUse = "N"}
            접수실 = New 접수실Record With {.certCode = "", .certPwd = ""}
        End Sub
    End Structure

    ''' <summary>
    ''' baselist 실손보험청구/CInsurance. CIip is "path/ip"; CIport is "apiPort/comPort/clickPort".
    ''' </summary>
    Public Structure 실손보험청구Record
        Public CIcorpName As String
        Public CIGWdrive As String
        Public CIip As String
        Public CIport As String
        Public CIsms As String
        Public ClwaitTime As String
        Public CIUse As String

        ''' <summary>
        ''' The first "/" part of CIip; IP is the second part.
        ''' </summary>
        Public ReadOnly Property Path As String
            Get
                Return Part(CIip, 0)
            End Get
        End Property
        Public ReadOnly Property IP As String
            Get
                Return Part(CIip, 1)
            End Get
        End Property
        ''' <summary>
        ''' CIport holds "apiPort/comPort/clickPort", so "1/2/3" gives ComPort "2" and Port "3". The
        ''' apiPort part has no property of its own.
        ''' </summary>
        Public ReadOnly Property ComPort As String
            Get
                Return Part(CIport, 1)
            End Get
        End Property
        Public ReadOnly Property Port As String
            Get
                Return Part(CIport, 2)
            End Get
        End Property

        ''' <summary>
        ''' A Nothing value counts as "". Any index past the last part gives "" rather than
        ''' throwing, so "a" at index 1 gives "".
        ''' </summary>
        Private Shared Function Part(value As String, index As Integer) As String
            Dim parts = Split(If(value, ""), "/")
            Return If(parts.Length > index, parts(index), "")
        End Function
    End Structure

    Public Structure 접수실Record
        Public certCode As String
        Public certPwd As String
    End Structure

End Class
