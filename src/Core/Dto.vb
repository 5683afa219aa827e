Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' OpnKey 0 marks a visit with no consultation yet: OpConsultBLL leaves it 0 when none is
    ''' found, and InfertilityBLL.Create then inserts one and writes the returned key back into this
    ''' object.
    ''' </summary>
    Public Class OpConsultDto
        Public Property UserCode As String
        Public Property OpnKey As Integer
        Public Property PatientNo As String
        Public Property VisitSlNo As String
        Public Property DoctorCode As String
        Public Property VisitDate As DateTime
    End Class

    ' The couple's details of one visit. Values come from text boxes and may be empty.
    Public Class InfertilityDto
        Public Property PtNo As String
        Public Property VisitSlno As String
        Public Property DoCode As String
        Public Property IN_HUSNAME As String
        Public Property IN_HUSOCC As String
        Public Property IN_HUSEDU As String
        ''' <summary>
        ''' Ages stay text here; SaveDetails stores an empty one as NULL and casts any other to
        ''' integer, so non-numeric text makes the save fail and return False.
        ''' </summary>
        Public Property IN_HUSAGE As String
        Public Property IN_WIFENAME As String
        Public Property IN_WIFEOCC As String
        Public Property IN_WIFEEDU As String
        Public Property IN_WIFEAGE As String
        Public Property IN_SEMREMARKS As String
        Public Property IN_MORPHOLOGY As String
        Public Property IN_MORPHOLOGYDATA As String
    End Class

    ' A row of the obstetric history; this form saves none.
    Public Class InfertilityObstDto
    End Class

    Public Class InfertilitySemenDto
        ''' <summary>
        ''' Sets the read-back order of the result rows, because GetSemen_Data sorts by it.
        ''' </summary>
        Public Property ISN_SLNO As Integer
        Public Property ISD_DATE As DateTime
        Public Property ISC_VOLUME As String
        Public Property ISC_VISCOSITY As String
        Public Property ISC_TOTSPERMCNT As String
        Public Property ISN_ACTIVEMOT As String
        Public Property ISN_SLUGGMOT As String
        Public Property ISN_DEAD As String
        Public Property ISC_PUS As String
        Public Property ISC_RBC As String
        ''' <summary>
        ''' Empty normal or abnormal counts are stored as NULL, and any other value is cast to
        ''' numeric.
        ''' </summary>
        Public Property ISN_NORMAL As String
        Public Property ISN_ABNORMAL As String
    End Class

End Namespace
