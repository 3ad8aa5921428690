Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PreOperativeCheckListDTO
        Public Property UserCode As String
        Public Property MultiHospitalCode As String
        ''' <summary>
        ''' Together with QuestSlno and CheckListtype, identifies the row that a save replaces.
        ''' </summary>
        Public Property TheaterBookSlno As Long
        Public Property BookDate As Date
        ''' <summary>
        ''' A value of ChrW(0), the Char default, is saved as no answer.
        ''' </summary>
        Public Property Answer As Char
        Public Property YesAnswer As String
        Public Property NoAnswer As String
        Public Property QuestSlno As Integer
        Public Property CheckListtype As String
    End Class
End Namespace
