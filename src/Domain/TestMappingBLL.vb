Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Core
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Reads and stores the lab analyzers' procedure mappings in the PostgreSQL database named by
    ''' the connection string "CAS" in Web.config
    ''' </summary>
    Public Class TestMappingBLL

        ''' <summary>
        ''' This method returns all lab analyzers (EQ_CODE, EQ_NAME)
        ''' </summary>
        Public Function GetLabAnalyzers() As DataTable
            Return GetTable("SELECT eq_code, eq_name FROM equipment ORDER BY eq_name")
        End Function

        ''' <summary>
        ''' This method returns the equipment type code of the analyzer
        ''' </summary>
        Public Function GetEquipmentTypeCodeforEquipmentSelected(ByVal EqCode As String) As String
            Using con As NpgsqlConnection = OpenConnection(), cmd As New NpgsqlCommand("SELECT eq_type_code FROM equipment WHERE eq_code = @eq", con)
                cmd.Parameters.AddWithValue("eq", EqCode)
                Return CStr(cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>
        ''' This method returns the saved procedure mappings of the analyzer
        ''' </summary>
        Public Function GetEquipmentProcedureMapping(ByVal EqCode As String) As DataTable
            Return GetTable("SELECT p.pdc_desc, m.pd_code, m.pg_code, m.epc_pdcode, m.epc_smcode, m.epc_send, m.epc_formula " &
                            "FROM equipment_procedure m JOIN procedures p ON p.pd_code = m.pd_code WHERE m.eq_code = @eq ORDER BY p.pdc_desc",
                            New NpgsqlParameter("eq", EqCode))
        End Function

        ''' <summary>
        ''' This method replaces the analyzer's mappings with the given list, in one transaction
        ''' </summary>
        Public Sub InsertEquipmentProcedureData(ByVal EqCode As String, ByVal Mappings As List(Of TestMappingDto))
            Using con As NpgsqlConnection = OpenConnection(), trans As NpgsqlTransaction = con.BeginTransaction()
                Using cmd As New NpgsqlCommand("DELETE FROM equipment_procedure WHERE eq_code = @eq", con, trans)
                    cmd.Parameters.AddWithValue("eq", EqCode)
                    cmd.ExecuteNonQuery()
                End Using
                For Each dto As TestMappingDto In Mappings
                    Using cmd As New NpgsqlCommand("INSERT INTO equipment_procedure (eq_code, eq_type_code, pd_code, pg_code, epc_pdcode, epc_smcode, epc_send, epc_formula) " &
                                                   "VALUES (@eq, @eqt, @pd, @pg, @epcpd, @epcsm, @send, @formula)", con, trans)
                        cmd.Parameters.AddWithValue("eq", dto.EqCode)
                        cmd.Parameters.AddWithValue("eqt", dto.EqTypeCode)
                        cmd.Parameters.AddWithValue("pd", dto.PdCode)
                        cmd.Parameters.AddWithValue("pg", dto.PgCode)
                        cmd.Parameters.AddWithValue("epcpd", dto.EpcPdCode)
                        cmd.Parameters.AddWithValue("epcsm", dto.EpcSmCode)
                        cmd.Parameters.AddWithValue("send", dto.EpcSend)
                        cmd.Parameters.AddWithValue("formula", dto.EpcFormula)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                trans.Commit()
            End Using
        End Sub

        ''' <summary>
        ''' This method returns the procedures of the hospital whose description contains the word
        ''' </summary>
        Public Function GetProceduresForMaping(ByVal Word As String, ByVal HoCode As String) As DataTable
            Return GetTable("SELECT pdc_desc, pd_code, pg_code FROM procedures WHERE ho_code = @ho AND strpos(lower(pdc_desc), lower(@word)) > 0 ORDER BY pdc_desc",
                            New NpgsqlParameter("ho", HoCode), New NpgsqlParameter("word", Word))
        End Function

        Private Function OpenConnection() As NpgsqlConnection
            Dim con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            con.Open()
            Return con
        End Function

        Private Function GetTable(ByVal Sql As String, ByVal ParamArray Parameters() As NpgsqlParameter) As DataTable
            Dim dt As New DataTable
            Using con As NpgsqlConnection = OpenConnection(), cmd As New NpgsqlCommand(Sql, con)
                cmd.Parameters.AddRange(Parameters)
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    dt.Load(reader)
                End Using
            End Using
            Return dt
        End Function

    End Class

End Namespace
