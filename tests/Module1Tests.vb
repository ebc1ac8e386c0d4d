Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Runs 3comcon.exe as its users do: under mono with LANG=es_MX.UTF-8, in a fresh current folder,
''' on a day's XML written here. Under Linux the CSV files land in the current folder under the
''' names "c:\docs\temp\yyyyMMdd.csv" and "c:\docs\temp\yyyyMMddd.csv".
''' </summary>
Public Class Module1Tests
    Implements IDisposable

    Private ReadOnly mBASE As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly mENTRADA As String = mBASE & "/in/"
    Private ReadOnly mTRABAJO As String = mBASE & "/work/"
    Private ReadOnly mACTUAL As String = mBASE & "/run/"

    Public Sub New()
        Directory.CreateDirectory(mENTRADA)
        Directory.CreateDirectory(mTRABAJO)
        Directory.CreateDirectory(mACTUAL)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mBASE, True)
    End Sub

    Private Shared Function Parte(ByVal mTIPO As String, ByVal mP1 As String, ByVal mP7 As String, ByVal mP11 As String) As String
        Return "<" & mTIPO & "><P1>" & mP1 & "</P1><P2>a</P2><P3>b</P3><P5>c</P5><P6>d</P6><P7>" & mP7 &
            "</P7><P8>e</P8><P9>f</P9><P10>g</P10><P11>" & mP11 & "</P11></" & mTIPO & ">"
    End Function

    Private Shared Function Llamada(ByVal mB1 As String, ByVal mB7 As String, ByVal mB8 As String, ByVal mB11 As String, ByVal mB14 As String, ByVal mPARTES As String) As String
        Return "<CDR><B1>" & mB1 & "</B1><B2>100</B2><B7>2026-03-05T" & mB7 & "</B7><B8>2026-03-05T" & mB8 &
            "</B8><B9>90</B9><B10>1</B10><B11>" & mB11 & "</B11><B12>A</B12><B13>B</B13><B14>" & mB14 &
            "</B14><B15>C</B15><B16>D</B16><B17>E</B17>" & mPARTES & "</CDR>"
    End Function

    ' Three calls on 5 March 2026: the first has a B5 row that matches no call, the second is the
    ' one whose B14 (with a single quote) matches a B5 and a B6 row, the third has an empty B14.
    Private Shared ReadOnly mDIA As String = "<Llamadas>" &
        Llamada("5551234", "13:05:30", "13:07:00", "LongDistance", "999",
                Parte("B3", "42", "7", "11") & Parte("B4", "x", "8", "12") & Parte("B5", "3", "otro", "13")) &
        Llamada("5559999", "00:00:05", "01:00:00", "local", "O'Neil",
                Parte("B3", "1", "7", "11") & Parte("B4", "2", "8", "12") & Parte("B5", "5", "O'Neil", "13") & Parte("B6", "6", "O'Neil", "14")) &
        Llamada("5550000", "23:59:59", "00:00:00", "Incoming", "",
                Parte("B3", "1", "7", "11") & Parte("B4", "2", "8", "12")) &
        "</Llamadas>"

    Private Function Ejecuta(ParamArray mARGUMENTOS() As String) As Integer
        Dim mINFO As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "3comcon.exe") & """ " & String.Join(" ", mARGUMENTOS))
        mINFO.UseShellExecute = False
        mINFO.WorkingDirectory = mACTUAL
        mINFO.EnvironmentVariables("LANG") = "es_MX.UTF-8"
        Using mPROCESO As Process = Process.Start(mINFO)
            mPROCESO.WaitForExit()
            Return mPROCESO.ExitCode
        End Using
    End Function

    ' Reads an output file keeping its byte order mark, which the program writes.
    Private Function Salida(ByVal mNOMBRE As String) As String
        Return New UTF8Encoding(False).GetString(File.ReadAllBytes(mACTUAL & "c:\docs\temp\" & mNOMBRE))
    End Function

    Private Shared Function Lineas(ParamArray mLINEAS() As String) As String
        Return ChrW(&HFEFF) & String.Join(vbCrLf, mLINEAS) & vbCrLf
    End Function

    <Fact>
    Public Sub Writes_one_line_per_call()
        File.WriteAllText(mENTRADA & "20260305.xml", mDIA)

        Assert.Equal(0, Ejecuta(mENTRADA, mTRABAJO, "05/03/2026"))

        Assert.Equal(Lineas(
            "1,3/5/2026,5551234,100,47130,47220,90,1,Larga Distancia,A,B,999,C,D,E",
            "2,3/5/2026,5559999,100,5,3600,90,1,local,A,B,O'Neil,C,D,E",
            "3,3/5/2026,5550000,100,86399,0,90,1,Entrada,A,B,0,C,D,E"), Salida("20260305.csv"))
        Assert.False(File.Exists(mTRABAJO & "20260305.log"))
    End Sub

    <Fact>
    Public Sub Writes_the_parties_of_each_call()
        File.WriteAllText(mENTRADA & "20260305.xml", mDIA)

        Assert.Equal(0, Ejecuta(mENTRADA, mTRABAJO, "05/03/2026"))

        Assert.Equal(Lineas(
            "1,1,42,0,b,a,c,d,7,e,f,g,11",
            "1,2,0,0,b,a,c,d,8,e,f,g,12",
            "2,1,1,0,b,a,c,d,7,e,f,g,11",
            "2,2,2,0,b,a,c,d,8,e,f,g,12",
            "2,3,5,0,b,a,c,d,0,e,f,g,13",
            "2,4,6,0,b,a,c,d,0,e,f,g,14,2",
            "3,1,1,0,b,a,c,d,7,e,f,g,11",
            "3,2,2,0,b,a,c,d,8,e,f,g,12"), Salida("20260305d.csv"))

        ' A B6 table without a P7 column matches no call, so no type-4 line is written.
        File.WriteAllText(mENTRADA & "20260306.xml", "<Llamadas>" & Llamada("5551234", "13:05:30", "13:07:00", "Local", "77",
            Parte("B3", "1", "7", "11") & Parte("B4", "2", "8", "12") & Parte("B5", "5", "77", "13") & "<B6><P1>6</P1></B6>") & "</Llamadas>")

        Assert.Equal(0, Ejecuta(mENTRADA, mTRABAJO, "06/03/2026"))

        Assert.Equal(Lineas(
            "1,1,1,0,b,a,c,d,7,e,f,g,11",
            "1,2,2,0,b,a,c,d,8,e,f,g,12",
            "1,3,5,0,b,a,c,d,77,e,f,g,13"), Salida("20260306d.csv"))
    End Sub

    <Fact>
    Public Sub Ends_without_output_when_a_guard_stops_the_run()
        File.WriteAllText(mENTRADA & "20260305.xml", mDIA)
        File.WriteAllText(mENTRADA & Today.ToString("yyyyMMdd") & ".xml", mDIA)

        Assert.Equal(0, Ejecuta())
        Assert.Equal(0, Ejecuta(mENTRADA, mTRABAJO, Today.ToString("dd/MM/yyyy")))
        Assert.Equal(0, Ejecuta(mENTRADA, mTRABAJO, "06/03/2026"))

        Assert.Empty(Directory.GetFileSystemEntries(mACTUAL))
        Assert.Empty(Directory.GetFileSystemEntries(mTRABAJO))
    End Sub

    <Fact>
    Public Sub Logs_a_day_that_cannot_be_loaded_or_written()
        File.WriteAllText(mENTRADA & "20260305.xml", "<Llamadas><CDR>")

        Assert.Equal(0, Ejecuta(mENTRADA, mTRABAJO, "05/03/2026"))

        Assert.Empty(Directory.GetFileSystemEntries(mACTUAL))
        Assert.Contains("ERROR al cargar el archivo: " & mENTRADA & "20260305.xml", File.ReadAllText(mTRABAJO & "20260305.log"))

        ' A folder standing where the party file goes makes its write fail; the calls file is still written.
        File.WriteAllText(mENTRADA & "20260306.xml", mDIA)
        Directory.CreateDirectory(mACTUAL & "c:\docs\temp\20260306d.csv")

        Assert.Equal(0, Ejecuta(mENTRADA, mTRABAJO, "06/03/2026"))

        Assert.True(File.Exists(mACTUAL & "c:\docs\temp\20260306.csv"))
        Assert.Contains("Se presentó el siguiente error al escribir el archivo: ", File.ReadAllText(mTRABAJO & "20260306.log"))
    End Sub
End Class
