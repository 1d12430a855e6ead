Namespace Cylaza.Mediware.CAS.Domain
    ' One specimen of a microbiology request (SpecimenNo, Remarks), or the request's header (the other fields)
    Public Class MicroBiologyDTO
        Public Property SpecimenNo As Integer
        Public Property Remarks As String
        Public Property ClinicalNotes As String
        Public Property AntiBioticUsed As String
        Public Property ReqType As String
        ''' <summary>
        ''' "IP" makes the save store IpNo as the admission-or-visit key; any other value makes it
        ''' store VscSlno.
        ''' </summary>
        Public Property OPIP As String
        Public Property IpNo As String
        Public Property VscSlno As String
        Public Property Docode As String
        Public Property pdcode As String
        Public Property PatientNo As String
        Public Property PRSLno As String
        ''' <summary>
        ''' "N" makes the save draw a new PMNCode; any other value replaces the rows of the given
        ''' PMNCode.
        ''' </summary>
        Public Property PageMode As String
        Public Property PMNCode As Integer
        Public Property Reqdate As Date
        ''' <summary>
        ''' Left at Date.MinValue when not posted; an edit then keeps the stored entry date.
        ''' VisitDate works the same way.
        ''' </summary>
        Public Property EntryDate As Date
        Public Property VisitDate As Date
    End Class
End Namespace
