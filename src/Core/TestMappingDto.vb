Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' One analyzer-procedure mapping, as Save hands it to TestMappingBLL
    ''' </summary>
    Public Class TestMappingDto
        Public Property EqTypeCode As String
        Public Property EqCode As String
        Public Property PdCode As String
        Public Property PgCode As String
        Public Property EpcPdCode As String
        Public Property EpcSmCode As String
        Public Property EpcSend As String
        Public Property EpcFormula As String
    End Class

End Namespace
