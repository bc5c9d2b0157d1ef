Imports System.Configuration
Imports Npgsql
Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Reads dialysis requests and prescriptions, and stores scheduled visits, in the database that Web.config names.</summary>
    Public Class DialysisBLL
        ''' <summary>
        ''' Each call opens a new connection from the "Dialysis" connection string, and the caller
        ''' owns it and must dispose it. It is returned already open, so SaveSchedule can begin a
        ''' transaction on it at once.
        ''' </summary>
        Private Function OpenConnection() As NpgsqlConnection
            Dim con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Dialysis").ConnectionString)
            con.Open()
            Return con
        End Function

        ''' <summary>Runs the query with its values as the parameters @p0, @p1, ...</summary>
        Private Function GetTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            ' Parameters are named by position: the first value becomes p0 and the second p1,
            ' matching @p0 and @p1 in the SQL. With no values the loop runs from 0 to -1, so it
            ' does nothing. Both Using blocks close the connection before returning, so the table
            ' holds copies of the rows.
            Using con As NpgsqlConnection = OpenConnection(), cmd As New NpgsqlCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Public Function GetDialysisParams(ByVal hospitalCode As String) As DataTable
            ' A Nothing hospital code is sent as an empty string rather than as a null parameter.
            Return GetTable("SELECT * FROM dialysis_params WHERE dpc_hocode = @p0", If(hospitalCode, ""))
        End Function

        ''' <summary>The prescription of the patient's dialysis request; visit key 0 is a request with no visit registered.</summary>
        Public Function GetPrescriptions(ByVal visitKey As Long, ByVal patientNo As String, ByVal dialysisRequestNo As Integer) As DataTable
            ' The inner joins drop any request that has no patient or prescription row. The LEFT
            ' JOIN keeps prescriptions that have no doctor, with the doctor columns set to DBNull.
            ' All three filters must match: in the tests, GetPrescriptions(0, "P1002", 1) returns
            ' no rows although both keys exist.
            Return GetTable("SELECT * FROM dialysis_request JOIN patient USING (pt_no) JOIN dialysis_prescription USING (dpd_reqno)" &
                            " LEFT JOIN doctor USING (doc_code) WHERE dpd_opnkey = @p0 AND pt_no = @p1 AND dpd_reqno = @p2",
                            visitKey, patientNo, dialysisRequestNo)
        End Function

        ''' <summary>Stores each visit of the list in one transaction, with the shared fields of visit. False when nothing could be stored.</summary>
        Public Function SaveSchedule(ByVal visit As DialysisVisit, ByVal visits As List(Of DialysisVisit), ByVal scheduleType As String) As Boolean
            ' An empty list returns False without opening a connection, the same result that a
            ' failed save gives.
            If visits.Count = 0 Then Return False
            Try
                ' Every insert shares this connection and transaction. If any insert throws,
                ' Commit is never reached and disposing the uncommitted transaction rolls it back,
                ' so either all visits are stored or none are.
                Using con As NpgsqlConnection = OpenConnection(), tran As NpgsqlTransaction = con.BeginTransaction()
                    For Each item As DialysisVisit In visits
                        ' Only the date, next date, session, remarks and SMS flag come from each
                        ' item. The prescription serial, patient, statuses, user and financial
                        ' year come from visit, and the schedule type comes from the argument.
                        Using cmd As New NpgsqlCommand("INSERT INTO dialysis_visit (dp_slno, pt_no, dvd_visitdate, dvd_nextschdate, ds_code, dvc_remarks," &
                                                       " dvc_sms, dvc_status, dvc_patientstatus, dvc_usercode, dvc_finyear, dvc_schtype)" &
                                                       " VALUES (@slno, @ptno, @date, @next, @session, @remarks, @sms, @status, @ptstatus, @user, @finyear, @type)", con, tran)
                            cmd.Parameters.AddWithValue("slno", visit.DialPrescSLNO)
                            cmd.Parameters.AddWithValue("ptno", visit.PatientNo)
                            cmd.Parameters.AddWithValue("date", item.DialVisitDate)
                            ' Date.MinValue marks "no next date" and is stored as NULL. CObj gives
                            ' both branches of If the common type Object.
                            cmd.Parameters.AddWithValue("next", If(item.NextSchDate = Date.MinValue, CObj(DBNull.Value), item.NextSchDate))
                            ' Nothing is stored as an empty string, not as NULL, and the same
                            ' holds for the remarks below.
                            cmd.Parameters.AddWithValue("session", If(item.DSCode, ""))
                            cmd.Parameters.AddWithValue("remarks", If(item.ScheduleReamrks, ""))
                            ' The Char becomes a one-character string, so 'N'c is stored as "N".
                            cmd.Parameters.AddWithValue("sms", CStr(item.IsSmsEnabled))
                            cmd.Parameters.AddWithValue("status", visit.DialVisitStatus)
                            cmd.Parameters.AddWithValue("ptstatus", visit.PatientStatus)
                            cmd.Parameters.AddWithValue("user", visit.UserCode)
                            cmd.Parameters.AddWithValue("finyear", visit.FinYear)
                            cmd.Parameters.AddWithValue("type", scheduleType)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                    tran.Commit()
                End Using
                Return True
            Catch ex As Exception
                Dim objFun As New GenFunction
                objFun.AddToLogFile("DialysisBLL > SaveSchedule()", ex, visit.PatientNo, scheduleType)
                Return False
            End Try
        End Function

        ''' <summary>How many visits the patient has scheduled on the date.</summary>
        Public Function GetStatusForDialysisDetails(ByVal patientNo As String, ByVal visitDate As Date) As Integer
            ' count(*) always returns exactly one row, even when nothing matches, so Rows(0)(0)
            ' exists. visitDate.Date drops any time of day, so the comparison uses midnight of
            ' that day.
            Return CInt(GetTable("SELECT count(*) FROM dialysis_visit WHERE pt_no = @p0 AND dvd_visitdate = @p1", patientNo, visitDate.Date).Rows(0)(0))
        End Function

        ''' <summary>How many scheduled visits the patient has.</summary>
        Public Function GetDialysisSchedule(ByVal patientNo As String) As Integer
            ' Counts every visit of the patient, whatever its date, status or schedule type.
            Return CInt(GetTable("SELECT count(*) FROM dialysis_visit WHERE pt_no = @p0", patientNo).Rows(0)(0))
        End Function
    End Class
End Namespace
