' Builds a welcome letter by loading one HTML template row from ActivitiesWebMergeLists by ID,
' choosing which language column to read, and passing that template and the caller's display
' options to ReplaceVariablesTags for tag substitution. An unknown ID or an empty template gives
' an empty string.
Imports ELDANOR.Data.Models
Imports ELDANOR.Common
Imports ELDANOR.Data
Imports Utilities
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class UserManagement
#Region " Declarations "

#End Region

#Region "Welcom Letter"
    ''' <summary>
    ''' Only the first matching row is read, and the connection is closed before substitution runs,
    ''' so ReplaceVariablesTags works on a string that is already loaded.
    ''' </summary>
    Public Function GenerateWelcomeLetterV2(ByVal UserNames As String(), ByVal ID As Integer, ByVal Aktivitet As String, ByVal ActivityShortDescription As String,
                                            ByVal FutureUsers As Boolean, ByVal ShowSSN As Boolean, ByVal ShowEmployeeSSN As Boolean, ByVal CSVExport As Boolean,
                                            ByVal ITRule As Boolean, ByVal LanguageID As Integer, ByVal ServerURL As String, ByVal SLI_ID As String,
                                            ByVal Sort As ELDANOR.Common.SortOrder, ByVal Options As MergeLetterOptions) As String

        Dim SqlStr As String = ""
        Dim Sqlcmd As SqlCommand
        Dim SqlConnection As SqlConnection = Connect2SQLServerNoErrorHandling("")
        Dim SqlDataReader As SqlDataReader
        Dim HTML As String = ""
        Dim CanBeUsedForType As Integer = 0
        ' Stays HTMLCode unless ITRule is set, so without that flag LanguageID never selects the
        ' column.
        Dim Col As String = "HTMLCode"

        Try
            SqlStr = "Select * From ActivitiesWebMergeLists Where (ID = @ID)"
            Sqlcmd = New SqlCommand(SqlStr, SqlConnection)
            Sqlcmd.Parameters.AddWithValue("@ID", ID)
            Sqlcmd.CommandTimeout = CommandTimeOut
            SqlDataReader = Sqlcmd.ExecuteReader()

            If Not SqlDataReader.HasRows() Then
                SqlDataReader.Close()
                SqlConnection.Close()
                Return ""
            Else
                SqlDataReader.Read()
                ' Read while the row is current and later passed to ReplaceVariablesTags.
                CanBeUsedForType = SqlDataReader("CanBeUsedOnUserType")
            End If

            If ITRule Then
                ' Any LanguageID other than da_DK or en keeps the default HTMLCode column.
                Select Case LanguageID
                    Case LanguageTypes.da_DK
                        Col = "HTMLCodeDK"
                    Case LanguageTypes.en
                        Col = "HTMLCode"
                End Select

                ' If the chosen column is empty, the first language from GetITRuleLanguages
                ' replaces LanguageID. For example, da_DK with an empty HTMLCodeDK and en as the
                ' first rule language switches to HTMLCode, and en also goes to
                ' ReplaceVariablesTags.
                If SqlDataReader(Col) = "" Then
                    LanguageID = (GetITRuleLanguages(ID))(0)
                    Select Case LanguageID
                        Case LanguageTypes.da_DK
                            Col = "HTMLCodeDK"
                        Case LanguageTypes.en
                            Col = "HTMLCode"
                    End Select
                End If
            End If

            HTML = SqlDataReader(Col)

            SqlDataReader.Close()
        Finally
            ' Also closes the reader when the query or a column read throws.
            SqlConnection.Close()
        End Try

        ' An empty template skips substitution entirely.
        If HTML = "" Then Return ""
        Return ReplaceVariablesTags(HTML, UserNames, SLI_ID, Aktivitet, ActivityShortDescription, FutureUsers, CSVExport, ShowSSN, ShowEmployeeSSN, LanguageID, ServerURL, Sort, Options.IncludePageBreaks, CanBeUsedForType, Options)
    End Function

#End Region

End Class
