' Converts one day's call-detail XML export into two CSV files, plus a log of any problems. Main
' runs Proceso. Proceso reads three command-line arguments through Inicializa: the source
' directory, the work directory and the day to process. It builds that day's yyyyMMdd.xml name and
' loads the file into the shared Llamadas DataSet via Carga_archivo_XML. For each CDR row it adds
' one call line to one builder and up to four party lines to another, taken from B3 and B4 at the
' same row index and from the first B5 and B6 rows whose P7 matches the call's B14. Both builders
' go to a fixed folder, and collected error text is appended to a log in the work directory
' through guarda_log.
Imports System.IO
Imports System.Text

Module Module1

    ''' <summary>
    ''' Holds the whole parsed XML file. Carga_archivo_XML replaces it with a new DataSet on every
    ''' call, so tables from one load never mix with another. Proceso reads CDR, B3 and B4 without
    ''' checking that they exist, and reads B5 and B6 only when they are present.
    ''' </summary>
    Public Llamadas As DataSet
    ''' <summary>
    ''' Reusable filtered views over B5 and B6. Proceso rebinds the table and resets RowFilter for
    ''' every CDR row, so each view holds only the matches for the current call.
    ''' </summary>
    Private vB5 As New DataView
    Private vB6 As New DataView

    Private mFECHAS(1000) As Date

    Sub Main()
        Proceso()
    End Sub

    ''' <summary>
    ''' Appends dato to sfile and creates the file if needed. Any I/O error is swallowed, so logging
    ''' can never stop the run, and a failed log write leaves no trace.
    ''' </summary>
    Private Sub guarda_log(ByVal sfile As String, ByVal dato As String)
        Try
            My.Computer.FileSystem.WriteAllText(sfile, dato, True)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns False with a description in mERROR when ReadXml throws, for example on a missing
    ''' file or malformed XML. In that case Llamadas stays an empty DataSet.
    ''' </summary>
    Private Function Carga_archivo_XML(ByVal mARCHIVO As String, ByRef mFECHA As Date, ByRef mERROR As String) As Boolean
        Llamadas = New DataSet

        Try
            Llamadas.ReadXml(mARCHIVO)
        Catch ex As Exception
            mERROR = "ERROR al cargar el archivo: " & mARCHIVO & " - " & ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Maps the English class-of-service code from column B11 to the Spanish label written into the
    ''' call CSV. Matching is exact and case-sensitive, and any code not listed, including an empty
    ''' one, is returned unchanged.
    ''' </summary>
    Private Function COS(ByVal mCOS As String) As String
        Select Case mCOS
            Case "Incoming" : Return "Entrada"
            Case "Wireless" : Return "Celular"
            Case "Internal" : Return "Interna"
            Case "Local" : Return "Llamada Local"
            Case "LongDistance" : Return "Larga Distancia"
            Case "International" : Return "Internacional"
            Case "TollFree" : Return "LD Gratis (01 800)"
            Case "Toll/Premium" : Return "LD Premium (01 900)"
            Case "COCode" : Return "Código CO"
            Case "TrunktoTrunk" : Return "Troncal a troncal"
            Case "AlternateCarrier" : Return "Cargo Alterno"
            Case "OperatorAssisted" : Return "Asistido por oper."
            Case Else : Return mCOS
        End Select

    End Function

    ''' <summary>
    ''' Takes the eight characters after the last backslash as yyyyMMdd and rebuilds them as
    ''' dd/MM/yyyy for Convert.ToDateTime, so parsing depends on the current culture reading the day
    ''' first. A name with fewer than eight characters after the backslash throws from Substring
    ''' before the Try. An unparsable date sets mERROR and returns Today.
    ''' </summary>
    Private Function Fecha_del_archivo(ByVal mARCH As String, ByRef mERROR As String) As Date
        Dim mCADENA As String = mARCH.Substring(mARCH.LastIndexOf("\") + 1, 8)

        Try
            Return Convert.ToDateTime(mCADENA.Substring(6, 2) & "/" & mCADENA.Substring(4, 2) & "/" & mCADENA.Substring(0, 4))
        Catch ex As Exception
            mERROR = "ERROR al asignar la fecha correspondiente al archivo: " & mCADENA & " - " & ex.Message
            Return Today
        End Try
    End Function
    ''' <summary>
    ''' Copies the command-line arguments into a six-slot array. The first three become the source
    ''' directory, the work directory and the start day. With fewer than three it returns a message
    ''' and leaves the ByRef values as they were; an empty return means success.
    ''' </summary>
    Private Function Inicializa(ByRef mDIR_A As String, ByRef mDIR_T As String, ByRef mFEC_I As Date) As String
        Dim mPARAMETROS(5) As String, cont As Integer, dato As String
        cont = 0

        For Each dato In My.Application.CommandLineArgs
            mPARAMETROS(cont) = dato
            cont = cont + 1
        Next

        If cont < 3 Then
            Return "Envío de parámetros erroneo. Favor de verificar ..."
        End If

        mDIR_A = mPARAMETROS(0)
        mDIR_T = mPARAMETROS(1)
        ' Implicit String-to-Date conversion, read with the current culture.
        mFEC_I = mPARAMETROS(2)

        Return ""
    End Function

    Private Sub Proceso()
        Dim mINICIALIZA As String = "", mDIRECTORIO_ARCHIVOS As String = "", mDIRECTORIO_TRABAJO As String = "", mFECHA_INICIAL As Date = Today
        Dim mLINEA As String, mCARGA As StringBuilder, mUDR As StringBuilder, mREGISTRO As StringBuilder, mARCHIVO_COMPLETO As String, mFECHA As Date, i As Integer
        Dim mFECHA_ARCHIVO As String, mID As Integer

        mUDR = New StringBuilder
        mCARGA = New StringBuilder
        mREGISTRO = New StringBuilder

        mINICIALIZA &= Inicializa(mDIRECTORIO_ARCHIVOS, mDIRECTORIO_TRABAJO, mFECHA_INICIAL)

        ' Any message from Inicializa ends the run before a log path is known, so bad arguments
        ' produce no log at all.
        If mINICIALIZA > "" Then
            Exit Sub
        End If

        ' A start day equal to today counts as nothing to do, and the run stops quietly.
        If mFECHA_INICIAL = Today Then Exit Sub

        mFECHA_ARCHIVO = mFECHA_INICIAL.ToString.Split(" ")(0)

        ' Reverses the slash-separated parts of the culture's short date, turning day/month/year
        ' into year, month, day. This yields yyyyMMdd.xml only when the short date format is
        ' dd/MM/yyyy.
        mFECHA_ARCHIVO = mFECHA_ARCHIVO.Split("/")(2) & mFECHA_ARCHIVO.Split("/")(1) & mFECHA_ARCHIVO.Split("/")(0) & ".xml"

        mFECHA = mFECHA_INICIAL

        ' Plain concatenation, so the source directory argument must end with a path separator.
        mARCHIVO_COMPLETO = mDIRECTORIO_ARCHIVOS & mFECHA_ARCHIVO

        ' A missing file ends the run without writing output or a log.
        If Not File.Exists(mARCHIVO_COMPLETO) Then Exit Sub

        If Not Carga_archivo_XML(mARCHIVO_COMPLETO, mFECHA, mINICIALIZA) Then
            mINICIALIZA = mINICIALIZA & "Error al cargar el archivo: " & mARCHIVO_COMPLETO & vbCr
        Else
            ' One pass per CDR row. Index i also picks the rows in B3 and B4, so those tables must
            ' hold their rows in the same order as CDR and at least as many, or Rows(i) throws.
            For i = 0 To Llamadas.Tables("CDR").Rows.Count - 1
                ' Output ids are CDR_id plus one; for example, CDR_id 41 gives 42. The same id
                ' starts the call line and every party line of that call.
                mID = CInt(Llamadas.Tables("CDR").Rows(i).Item("CDR_id") + 1)
                mLINEA = mID.ToString & ","
                ' The call date is the run's start day written as month/day/year without zero
                ' padding, not a value from the record.
                mLINEA = mLINEA & mFECHA_INICIAL.Month.ToString & "/" & mFECHA_INICIAL.Day.ToString & "/" & mFECHA_INICIAL.Year.ToString & ","
                mLINEA += (Llamadas.Tables("CDR").Rows(i).Item("B1") & ",")
                mLINEA += (Llamadas.Tables("CDR").Rows(i).Item("B2") & ",")
                ' Only the time of day is kept, as seconds since midnight: a B7 of 14:30:15
                ' becomes 52215. B8 is converted the same way on the next line.
                mLINEA += Convert.ToDateTime(Llamadas.Tables("CDR").Rows(i).Item("B7")).TimeOfDay.Duration.TotalSeconds.ToString & ","
                mLINEA += Convert.ToDateTime(Llamadas.Tables("CDR").Rows(i).Item("B8")).TimeOfDay.Duration.TotalSeconds.ToString & ","
                mLINEA += (Llamadas.Tables("CDR").Rows(i).Item("B9") & ",")
                mLINEA += (Llamadas.Tables("CDR").Rows(i).Item("B10") & ",")
                mLINEA += (COS(Llamadas.Tables("CDR").Rows(i).Item("B11")) & ",")
                ' A column absent from the XML makes Item throw. Each Try then writes an empty
                ' field (0 for B16), so every call line keeps the same number of commas.
                Try
                    mLINEA += (Llamadas.Tables("CDR").Rows(i).Item("B12") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                mLINEA = mLINEA & Llamadas.Tables("CDR").Rows(i).Item("B13").ToString & ","
                ' An empty B14 is written as 0. B14 is also the key used below to find the B5 and
                ' B6 party rows.
                If Llamadas.Tables("CDR").Rows(i).Item("B14").ToString.Length = 0 Then
                    mLINEA = mLINEA & "0,"
                Else
                    mLINEA += (Llamadas.Tables("CDR").Rows(i).Item("B14") & ",")
                End If
                Try
                    mLINEA += (Llamadas.Tables("CDR").Rows(i).Item("B15") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += (Llamadas.Tables("CDR").Rows(i).Item("B16") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try
                Try
                    ' Last field, with no trailing comma; a single space stands in when B17 is
                    ' absent.
                    mLINEA += (Llamadas.Tables("CDR").Rows(i).Item("B17") & "")
                Catch ex As Exception
                    mLINEA = mLINEA & " "
                End Try

                mCARGA.Append(mLINEA & vbCrLf)

                ' Party line type 1, from B3: id, type, P1, a fixed 0, then P3, P2, P5, P6, P7,
                ' P8, P9, P10 and P11. P1, P7 and P11 pass through Int64 and default to 0; guarded
                ' text fields default to empty. P2, P5 and P10 have no Try, so a missing one ends
                ' the whole run with an exception.
                mLINEA = mID.ToString & ",1,"

                Try
                    mLINEA = mLINEA & Convert.ToInt64(Llamadas.Tables("B3").Rows(i).Item("P1")).ToString & ","
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try

                mLINEA = mLINEA & "0,"

                Try
                    mLINEA += (Llamadas.Tables("B3").Rows(i).Item("P3") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                mLINEA += (Llamadas.Tables("B3").Rows(i).Item("P2") & ",")
                mLINEA += (Llamadas.Tables("B3").Rows(i).Item("P5") & ",")
                Try
                    mLINEA += (Llamadas.Tables("B3").Rows(i).Item("P6") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += Convert.ToInt64(Llamadas.Tables("B3").Rows(i).Item("P7")).ToString & ","
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try
                Try
                    mLINEA += (Llamadas.Tables("B3").Rows(i).Item("P8") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += (Llamadas.Tables("B3").Rows(i).Item("P9") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                mLINEA += (Llamadas.Tables("B3").Rows(i).Item("P10") & ",")
                Try
                    mLINEA += Convert.ToInt64(Llamadas.Tables("B3").Rows(i).Item("P11")).ToString
                Catch ex As Exception
                    mLINEA = mLINEA & "0"
                End Try

                mUDR.Append(mLINEA & vbCrLf)

                ' Type 2 repeats the type-1 layout from B4, except that P10 is guarded here and
                ' written through ToString.
                mLINEA = mID.ToString & ",2,"

                Try
                    mLINEA = mLINEA & Convert.ToInt64(Llamadas.Tables("B4").Rows(i).Item("P1")).ToString & ","
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try

                mLINEA = mLINEA & "0,"

                Try
                    mLINEA += (Llamadas.Tables("B4").Rows(i).Item("P3") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                mLINEA += (Llamadas.Tables("B4").Rows(i).Item("P2") & ",")
                mLINEA += (Llamadas.Tables("B4").Rows(i).Item("P5") & ",")
                Try
                    mLINEA += (Llamadas.Tables("B4").Rows(i).Item("P6") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += Convert.ToInt64(Llamadas.Tables("B4").Rows(i).Item("P7")).ToString & ","
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try
                Try
                    mLINEA += (Llamadas.Tables("B4").Rows(i).Item("P8") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += (Llamadas.Tables("B4").Rows(i).Item("P9") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += (Llamadas.Tables("B4").Rows(i).Item("P10").ToString & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += Convert.ToInt64(Llamadas.Tables("B4").Rows(i).Item("P11")).ToString
                Catch ex As Exception
                    mLINEA = mLINEA & "0"
                End Try

                mUDR.Append(mLINEA & vbCrLf)

                ' B5 and B6 are optional. Any Continue For here or at B6 skips the rest of this
                ' call, so a call with no B5 match never gets a type-4 line even if B6 would
                ' match.
                If Llamadas.Tables("B5") Is Nothing Then Continue For
                If Llamadas.Tables("B5").Columns("P7") Is Nothing Then Continue For
                If Llamadas.Tables("B5").Rows.Count = 0 Then Continue For
                vB5.Table = Llamadas.Tables("B5")
                ' Selects the B5 rows whose P7 equals this call's B14 text. Single quotes are
                ' doubled so they stay inside the filter's string literal, and only the first
                ' match is written.
                vB5.RowFilter = "P7 = '" & Llamadas.Tables("CDR").Rows(i).Item("B14").ToString.Replace("'", "''") & "'"
                If vB5.Count = 0 Then Continue For
                mLINEA = mID.ToString & ",3,"
                Try
                    mLINEA = mLINEA & Convert.ToInt64(vB5.Item(0).Item("P1")).ToString & ","
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try

                mLINEA = mLINEA & "0,"

                Try
                    mLINEA += (vB5.Item(0).Item("P3") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                mLINEA += (vB5.Item(0).Item("P2") & ",")
                mLINEA += (vB5.Item(0).Item("P5") & ",")
                Try
                    mLINEA += (vB5.Item(0).Item("P6") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try

                    ' P7 is the matched B14 text converted to Int64, so a non-numeric key is
                    ' written as 0.
                    mLINEA = mLINEA & Convert.ToInt64(vB5.Item(0).Item("P7")).ToString & ","
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try
                Try
                    mLINEA += (vB5.Item(0).Item("P8") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += (vB5.Item(0).Item("P9") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += (vB5.Item(0).Item("P10") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += Convert.ToInt64(vB5.Item(0).Item("P11")).ToString
                Catch ex As Exception
                    mLINEA = mLINEA & "0"
                End Try

                mUDR.Append(mLINEA & vbCrLf)

                If Llamadas.Tables("B6") Is Nothing Then Continue For
                If Llamadas.Tables("B6").Columns("P7") Is Nothing Then Continue For
                If Llamadas.Tables("B6").Rows.Count = 0 Then Continue For
                vB6.Table = Llamadas.Tables("B6")
                vB6.RowFilter = "P7 = '" & Llamadas.Tables("CDR").Rows(i).Item("B14").ToString.Replace("'", "''") & "'"
                If vB6.Count = 0 Then Continue For
                ' Type 4, from B6, follows the type-3 layout but ends with a comma and the id
                ' again, so these lines carry one more field than the other party lines.
                mLINEA = mID.ToString & ",4,"
                Try
                    mLINEA = mLINEA & Convert.ToInt64(vB6.Item(0).Item("P1")).ToString & ","
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try

                mLINEA = mLINEA & "0,"

                Try
                    mLINEA += (vB6.Item(0).Item("P3") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                mLINEA += (vB6.Item(0).Item("P2") & ",")
                mLINEA += (vB6.Item(0).Item("P5") & ",")
                Try
                    mLINEA += (vB6.Item(0).Item("P6") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += Convert.ToInt64(vB6.Item(0).Item("P7")).ToString & ","
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try
                Try
                    mLINEA += (vB6.Item(0).Item("P8") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += (vB6.Item(0).Item("P9") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += (vB6.Item(0).Item("P10") & ",")
                Catch ex As Exception
                    mLINEA = mLINEA & ","
                End Try
                Try
                    mLINEA += Convert.ToInt64(vB6.Item(0).Item("P11")).ToString & ","
                Catch ex As Exception
                    mLINEA = mLINEA & "0,"
                End Try
                mLINEA = mLINEA & mID.ToString

                mUDR.Append(mLINEA & vbCrLf)
            Next

            Try
                ' The party file gets a "d" suffix and the call file has none. Both go to a fixed
                ' folder regardless of the directory arguments, and each overwrites any earlier
                ' output for that day. A write failure is only recorded for the log.
                My.Computer.FileSystem.WriteAllText("c:\docs\temp\" & mFECHA_INICIAL.ToString("yyyyMMdd") & "d.csv", mUDR.ToString, False)
            Catch ex As Exception
                mINICIALIZA = mINICIALIZA & "Se presentó el siguiente error al escribir el archivo: " & ex.Message
            End Try
            Try
                My.Computer.FileSystem.WriteAllText("c:\docs\temp\" & mFECHA_INICIAL.ToString("yyyyMMdd") & ".csv", mCARGA.ToString, False)
            Catch ex As Exception
                mINICIALIZA = mINICIALIZA & "Se presentó el siguiente error al escribir el archivo: " & ex.Message
            End Try

            mCARGA.Length = 0
            mUDR.Length = 0
        End If

        If mINICIALIZA > "" Then
            ' The log path is the work directory joined by plain concatenation, and it is written
            ' only when error text was collected. Text is appended, so errors from repeated runs
            ' for the same day build up in one file.
            guarda_log(mDIRECTORIO_TRABAJO & mFECHA_INICIAL.ToString("yyyyMMdd") & ".log", mINICIALIZA)
        End If

    End Sub
End Module
