Imports ADODB

Module bas_DatenbankLesenSchreiben

    ''' <summary>
    ''' PfadDatenbank receives the program's own folder in DatabaseIniAuslesen and is used there
    ''' only to build the path of Database.ini.
    ''' </summary>
    Dim PfadDatenbank As String

    ''' <summary>
    ''' The server, database, login name and password below are filled by DatabaseIniAuslesen and
    ''' read by DatenbankVerbindung, so DatabaseIniAuslesen has to run before the connection is
    ''' opened.
    ''' </summary>
    Dim SQLServerName As String
    Dim DatenbankName As String
    Dim AnmeldeName As String
    Dim Kennwort As String
    Dim ComputerName As String

    ''' <summary>
    ''' One connection and one recordset are shared by every receive and send method in this module.
    ''' If a method leaves rs open, the next rs.Open call fails, which is why each Catch passes rs
    ''' to RecordsetSchliessen.
    ''' </summary>
    Dim conn As New ADODB.Connection
    Dim rs As New ADODB.Recordset
    Dim SQL As String


    ''' <summary>
    ''' rs2 is used only by ArtikelSenden, to reset a sync flag while rs is still stepping through
    ''' the article rows.
    ''' </summary>
    Dim rs2 As New ADODB.Recordset
    Dim SQL2 As String

    ''' <summary>
    ''' In VB.NET the As clause covers all three names, so all three are String. They live at module
    ''' level so each Catch can show the column name and type code of the failing step. SpaltenTyp
    ''' stores the ADO type code as text, and the comparisons with DataTypeEnum convert it back to a
    ''' number.
    ''' </summary>
    Dim SpaltenName, SpaltenWert, SpaltenTyp As String


    ''' <summary>
    ''' IniAuslesen returns the line that directly follows a line exactly equal to Suchen. For the
    ''' lines "[Anmeldename]" and "abc" it returns "abc". If the key occurs more than once, the last
    ''' match wins. A missing key gives "", and so does a file that cannot be opened, because the
    ''' Catch swallows the error.
    ''' </summary>
    Public Function IniAuslesen(PfadDatei, Suchen)
        Dim reader As System.IO.StreamReader
        Dim zeile, Ausgabe As String

        Ausgabe = ""
        Try
            reader = My.Computer.FileSystem.OpenTextFileReader(PfadDatei)
            Do
                zeile = reader.ReadLine()
                ' The value line is read here as well, so it is consumed and never itself compared
                ' with Suchen.
                If zeile = Suchen Then Ausgabe = reader.ReadLine()
            Loop While Not zeile Is Nothing
            reader.Close()
        Catch ex As Exception

        End Try
        Return Ausgabe
    End Function

    ''' <summary>
    ''' SQLKennwort builds its result from every sixth character of the stored text, starting at
    ''' position 6. While the length exceeds the counter, the loop appends the character at counter
    ''' + 1 and then adds 6. For 13 characters the counter takes 5 and 11, giving characters 6 and
    ''' 12; at 17 the loop stops. An input shorter than 6 characters yields "".
    ''' </summary>
    Public Function SQLKennwort(ByVal Kennwort)
        Dim Anzeige As String
        Anzeige = ""
        Dim SchleifenZaehler As Integer
        SchleifenZaehler = 5
        While (Len(Kennwort) > SchleifenZaehler) = True
            Anzeige = Anzeige + Mid(Kennwort, SchleifenZaehler + 1, 1)
            SchleifenZaehler = SchleifenZaehler + 6
        End While
        Return Anzeige
    End Function

    ''' <summary>
    ''' DatabaseIniAuslesen loads server, database, login name and stored password from Database.ini
    ''' in the program folder. Each value is the line after its bracketed key. It must run before
    ''' DatenbankVerbindung.
    ''' </summary>
    Public Sub DatabaseIniAuslesen()
        ComputerName = Environment.MachineName ' Computername auslesen

        PfadDatenbank = My.Application.Info.DirectoryPath

        SQLServerName = IniAuslesen((PfadDatenbank & "\Database.ini"), "[ServerHaupt]")
        DatenbankName = IniAuslesen((PfadDatenbank & "\Database.ini"), "[ServerDatenbank]")
        AnmeldeName = IniAuslesen((PfadDatenbank & "\Database.ini"), "[Anmeldename]")
        Kennwort = IniAuslesen((PfadDatenbank & "\Database.ini"), "[Kennwort]")

        ' The stored text is reduced to the real password by SQLKennwort. An empty result makes
        ' DatenbankVerbindung fall back to Windows authentication.
        Kennwort = SQLKennwort(Kennwort)

    End Sub

    ''' <summary>
    ''' LizenzAuslesen compares Lizenz with Lizenznummer of the first row the query returns. It
    ''' gives "OK" on a match and "FEHLER" otherwise. It gives "" when the table has no rows or any
    ''' error occurs, for example when conn is not open.
    ''' </summary>
    Public Function LizenzAuslesen(ByVal Lizenz) 'NEU 201404
        Dim Ausgabe As String
        Ausgabe = ""
        Try
            SQL = "SELECT TOP 1 Lizenznummer,MobilKennung FROM tbl_S_ServiceBerechtigung01"
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            ' Right after Open, BOF is True only when no row was returned.
            If rs.BOF = False Then
                If rs.Fields("Lizenznummer").Value = Lizenz Then
                    Ausgabe = "OK"
                Else
                    Ausgabe = "FEHLER"
                End If
            End If
            rs.Close()
        Catch ex As Exception

        End Try
        Return Ausgabe
    End Function



    ''' <summary>
    ''' DatenbankVerbindung opens the shared conn that every other database method uses. With both
    ''' login name and password set it uses a SQL Server login; if either one is empty it uses
    ''' integrated Windows security. A failure is only shown in a message box and leaves conn
    ''' closed, so later recordset Open calls end up in their own Catch blocks.
    ''' </summary>
    Public Sub DatenbankVerbindung()
        Try
            If (AnmeldeName <> "") And (Kennwort <> "") Then
                conn.Open("Provider = SQLOLEDB;user id = " & AnmeldeName & ";password = " & Kennwort & " ;Initial Catalog = " & DatenbankName & " ;Data Source = " & SQLServerName)
            Else
                conn.Open("Provider = SQLOLEDB;INTEGRATED SECURITY=SSPI;PERSIST SECURITY INFO=FALSE;USER ID=;Initial Catalog = " & DatenbankName & " ;Data Source = " & SQLServerName)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ' Recordset schliessen, das ein Fehler offen gelassen hat, damit der naechste Auftrag es wieder oeffnen kann
    Sub RecordsetSchliessen(ByVal Satz As ADODB.Recordset)
        ' Only an open recordset is touched. A pending AddNew or edit is cancelled first, because
        ' ADO raises an error when Close is called during an edit, and the half-filled row is
        ' discarded rather than saved.
        If Satz.State = ADODB.ObjectStateEnum.adStateOpen Then
            If Satz.EditMode <> ADODB.EditModeEnum.adEditNone Then Satz.CancelUpdate()
            Satz.Close()
        End If
    End Sub

    ''' <summary>
    ''' LieferscheineEmpfangen takes a ";"-terminated list. Field 1 is the key column name and field
    ''' 2 the delivery note number; then come pairs of column name and value. Example:
    ''' "LieferscheinNr;L100;Betrag;12,5;" finds delivery note L100, creates it with that key if it
    ''' is missing, and then sets Betrag.
    ''' </summary>
    Public Sub LieferscheineEmpfangen(ByVal LieferscheinStringEmpfang)
        Try
            Dim Start = 1
            ' InStr counts from 1 and returns 0 when no ";" follows. Then StartNeu - Start is
            ' negative, Mid throws, and the Catch reports the error.
            Dim StartNeu As Integer = InStr(Start, LieferscheinStringEmpfang, ";")
            Dim Spalte01 As String = Mid(LieferscheinStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1
            StartNeu = InStr(Start, LieferscheinStringEmpfang, ";")
            Dim Spalte02 As String = Mid(LieferscheinStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            ' Single quotes in the key are doubled so the value stays one SQL string literal. The
            ' WHERE clause always uses LieferscheinNr, whatever column name field 1 names.
            SQL = "SELECT * FROM tbl_FA02_Lieferschein WHERE (LieferscheinNr = N'" & Replace(Spalte02, "'", "''") & "')"
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            ' An empty result means the number is new: AddNew starts a row and the key column is
            ' set. Otherwise the existing row is edited in place.
            If rs.BOF Then
                rs.AddNew()
                rs.Fields(Spalte01).Value = Spalte02
            End If


            ' At most 200 pairs are applied. The loop also stops as soon as no further ";" follows
            ' a name or a value, so a trailing name without a value is ignored.
            For i = 1 To 200
                StartNeu = InStr(Start, LieferscheinStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenName = Mid(LieferscheinStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1

                If SpaltenName = "ebLieferzeitraum" Then

                End If

                StartNeu = InStr(Start, LieferscheinStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenWert = Mid(LieferscheinStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1
                ' Inside a value, "|" stands for a line break, matching how ArtikelSenden encodes
                ' multi-line text.
                SpaltenWert = Replace(SpaltenWert, "|", vbNewLine)
                ' A column name that the table does not have makes Fields throw, and the Catch
                ' then shows that name.
                SpaltenTyp = rs.Fields(SpaltenName).Type
                If SpaltenName = "geprueft02" Then

                End If
                ' For double, boolean, numeric and timestamp columns, an empty value is not stored
                ' as text. Booleans become False and the other types become NULL. Non-empty text
                ' is handed to ADO for conversion. All other column types receive the string as
                ' is, including "".
                If SpaltenTyp = ADODB.DataTypeEnum.adDouble Or SpaltenTyp = ADODB.DataTypeEnum.adBoolean Or SpaltenTyp = ADODB.DataTypeEnum.adNumeric Or SpaltenTyp = ADODB.DataTypeEnum.adDBTimeStamp Then  'NUMERIC Spalte
                    If SpaltenWert <> "" Then
                        rs.Fields(SpaltenName).Value = SpaltenWert
                    Else
                        If SpaltenTyp = ADODB.DataTypeEnum.adBoolean Then
                            rs.Fields(SpaltenName).Value = False
                        Else
                            rs.Fields(SpaltenName).Value = DBNull.Value
                        End If

                    End If
                Else
                    rs.Fields(SpaltenName).Value = SpaltenWert
                End If


            Next
            ' Update writes the row only after every pair has been set, so an error inside the
            ' loop stores nothing; the Catch cancels the pending edit.
            rs.Update()
            rs.Close()
        Catch ex As Exception
            RecordsetSchliessen(rs)
            MsgBox(ex.Message & " / " & SpaltenName & " / " & SpaltenTyp)
        End Try
    End Sub

    ''' <summary>
    ''' LieferscheinePositionenEmpfangen skips fields 1 and 2. Fields 3 to 6 give the first key
    ''' column and the delivery note number, then the second key column and the position. After that
    ''' come name/value pairs. Example: "a;b;LieferscheinNr;L100;Pos;3;Menge;2;" finds or creates
    ''' position 3 of L100 and sets Menge.
    ''' </summary>
    Public Sub LieferscheinePositionenEmpfangen(ByVal LieferscheinPositionenStringEmpfang)
        Try
            Dim Start = 1
            ' The first two fields are only stepped over; their text is never read.
            Dim StartNeu As Integer = InStr(Start, LieferscheinPositionenStringEmpfang, ";")
            Start = StartNeu + 1
            StartNeu = InStr(Start, LieferscheinPositionenStringEmpfang, ";")
            Start = StartNeu + 1
            StartNeu = InStr(Start, LieferscheinPositionenStringEmpfang, ";")
            Dim Spalte01 As String = Mid(LieferscheinPositionenStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, LieferscheinPositionenStringEmpfang, ";")
            Dim Spalte02 As String = Mid(LieferscheinPositionenStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, LieferscheinPositionenStringEmpfang, ";")
            Dim Spalte03 As String = Mid(LieferscheinPositionenStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, LieferscheinPositionenStringEmpfang, ";")
            Dim Spalte04 As String = Mid(LieferscheinPositionenStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            ' A position row is identified by both the delivery note number and the position, each
            ' quoted with doubled apostrophes.
            SQL = "SELECT * FROM tbl_FA02_Lieferschein_Positionen WHERE (LieferscheinNr = N'" & Replace(Spalte02, "'", "''") & "') and (Pos = N'" & Replace(Spalte04, "'", "''") & "')"
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

            If rs.BOF Then
                rs.AddNew()
                rs.Fields(Spalte01).Value = Spalte02
                rs.Fields(Spalte03).Value = Spalte04
            End If


            For i = 1 To 200
                StartNeu = InStr(Start, LieferscheinPositionenStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenName = Mid(LieferscheinPositionenStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1

                If SpaltenName = "PosNachlass" Then

                End If

                StartNeu = InStr(Start, LieferscheinPositionenStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenWert = Mid(LieferscheinPositionenStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1
                SpaltenWert = Replace(SpaltenWert, "|", vbNewLine)
                SpaltenTyp = rs.Fields(SpaltenName).Type

                ' Unlike the delivery note header, an empty value in a boolean column becomes NULL
                ' here, not False.
                If SpaltenTyp = ADODB.DataTypeEnum.adDouble Or SpaltenTyp = ADODB.DataTypeEnum.adBoolean Or SpaltenTyp = ADODB.DataTypeEnum.adNumeric Or SpaltenTyp = ADODB.DataTypeEnum.adDBTimeStamp Then  'NUMERIC Spalte
                    If SpaltenWert <> "" Then
                        rs.Fields(SpaltenName).Value = SpaltenWert
                    Else
                        rs.Fields(SpaltenName).Value = DBNull.Value
                    End If
                Else
                    rs.Fields(SpaltenName).Value = SpaltenWert
                End If


            Next
            rs.Update()
            rs.Close()
        Catch ex As Exception
            RecordsetSchliessen(rs)
            MsgBox(ex.Message & " / " & SpaltenName & " / " & SpaltenTyp)
        End Try
    End Sub

    ''' <summary>
    ''' LieferscheineRichTextEmpfangen first turns every "|" in the whole message into a line break.
    ''' It then splits the message into only three parts: the delivery note number, a column name,
    ''' and everything after the second ";" as the value, so the value may itself contain
    ''' semicolons. Example: "L100;Bemerkung;a;b" writes "a;b" into Bemerkung of L100.
    ''' </summary>
    Public Sub LieferscheineRichTextEmpfangen(ByVal LieferscheineRichTextStringEmpfangen)
        LieferscheineRichTextStringEmpfangen = Replace(LieferscheineRichTextStringEmpfangen, "|", vbNewLine)
        Try
            Dim Start = 1
            Dim StartNeu As Integer
            StartNeu = InStr(Start, LieferscheineRichTextStringEmpfangen, ";")
            Dim Spalte01 As String = Mid(LieferscheineRichTextStringEmpfangen, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, LieferscheineRichTextStringEmpfangen, ";")
            Dim Spalte02 As String = Mid(LieferscheineRichTextStringEmpfangen, Start, StartNeu - Start)

            ' Right with Len minus StartNeu takes every character after the second ";".
            Dim Spalte03 As String = Right(LieferscheineRichTextStringEmpfangen, Len(LieferscheineRichTextStringEmpfangen) - StartNeu)
            SQL = "SELECT TOP 1 * FROM tbl_FA02_Lieferschein WHERE (LieferscheinNr = N'" & Replace(Spalte01, "'", "''") & "')"
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            ' An unknown number is ignored here; no new row is created.
            If rs.BOF = False Then
                rs.Fields(Spalte02).Value = Spalte03
                rs.Update()
            End If
            rs.Close()
        Catch ex As Exception
            RecordsetSchliessen(rs)
            MsgBox(ex.Message & " / " & SpaltenName & " / " & SpaltenTyp)
        End Try
    End Sub

    ''' <summary>
    ''' RechnungenEmpfangen uses the same message layout and empty-value rules as
    ''' LieferscheineEmpfangen, applied to the invoice table and looked up by RechnungNr.
    ''' </summary>
    Public Sub RechnungenEmpfangen(ByVal RechnungStringEmpfang)
        Try
            Dim Start = 1
            Dim StartNeu As Integer = InStr(Start, RechnungStringEmpfang, ";")
            Dim Spalte01 As String = Mid(RechnungStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, RechnungStringEmpfang, ";")
            Dim Spalte02 As String = Mid(RechnungStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            SQL = "SELECT * FROM tbl_FA02_Rechnung WHERE (RechnungNr = N'" & Replace(Spalte02, "'", "''") & "')"
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

            ' A new invoice number starts a new row; a known one is updated in place.
            If rs.BOF Then
                rs.AddNew()
                rs.Fields(Spalte01).Value = Spalte02
            End If


            For i = 1 To 200
                StartNeu = InStr(Start, RechnungStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenName = Mid(RechnungStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1

                If SpaltenName = "ebLieferzeitraum" Then

                End If

                StartNeu = InStr(Start, RechnungStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenWert = Mid(RechnungStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1
                SpaltenWert = Replace(SpaltenWert, "|", vbNewLine)
                SpaltenTyp = rs.Fields(SpaltenName).Type
                If SpaltenName = "geprueft02" Then

                End If
                ' Empty values in boolean columns become False, and in the other typed columns
                ' NULL, exactly as for delivery notes.
                If SpaltenTyp = ADODB.DataTypeEnum.adDouble Or SpaltenTyp = ADODB.DataTypeEnum.adBoolean Or SpaltenTyp = ADODB.DataTypeEnum.adNumeric Or SpaltenTyp = ADODB.DataTypeEnum.adDBTimeStamp Then  'NUMERIC Spalte
                    If SpaltenWert <> "" Then
                        rs.Fields(SpaltenName).Value = SpaltenWert
                    Else
                        If SpaltenTyp = ADODB.DataTypeEnum.adBoolean Then
                            rs.Fields(SpaltenName).Value = False
                        Else
                            rs.Fields(SpaltenName).Value = DBNull.Value
                        End If

                    End If
                Else
                    rs.Fields(SpaltenName).Value = SpaltenWert
                End If
            Next
            rs.Update()
            rs.Close()
        Catch ex As Exception
            RecordsetSchliessen(rs)
            MsgBox(ex.Message & " / " & SpaltenName & " / " & SpaltenTyp)
        End Try
    End Sub

    ''' <summary>
    ''' RechnungenPositionenEmpfangen uses the same layout as LieferscheinePositionenEmpfangen.
    ''' Invoice positions are identified by RechnungNr and Pos, and empty values in typed columns,
    ''' booleans included, become NULL.
    ''' </summary>
    Public Sub RechnungenPositionenEmpfangen(ByVal RechnungPositionenStringEmpfang)
        Try
            Dim Start = 1
            Dim StartNeu As Integer = InStr(Start, RechnungPositionenStringEmpfang, ";")
            Start = StartNeu + 1
            StartNeu = InStr(Start, RechnungPositionenStringEmpfang, ";")
            Start = StartNeu + 1
            StartNeu = InStr(Start, RechnungPositionenStringEmpfang, ";")
            Dim Spalte01 As String = Mid(RechnungPositionenStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, RechnungPositionenStringEmpfang, ";")
            Dim Spalte02 As String = Mid(RechnungPositionenStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, RechnungPositionenStringEmpfang, ";")
            Dim Spalte03 As String = Mid(RechnungPositionenStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, RechnungPositionenStringEmpfang, ";")
            Dim Spalte04 As String = Mid(RechnungPositionenStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            ' Both key values are quoted with doubled apostrophes, and the lookup columns are
            ' fixed no matter which column names fields 3 and 5 give.
            SQL = "SELECT * FROM tbl_FA02_Rechnung_Positionen WHERE (RechnungNr = N'" & Replace(Spalte02, "'", "''") & "') and (Pos = N'" & Replace(Spalte04, "'", "''") & "')"
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

            If rs.BOF Then
                rs.AddNew()
                rs.Fields(Spalte01).Value = Spalte02
                rs.Fields(Spalte03).Value = Spalte04
            End If


            For i = 1 To 200
                StartNeu = InStr(Start, RechnungPositionenStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenName = Mid(RechnungPositionenStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1

                If SpaltenName = "PosNachlass" Then

                End If

                StartNeu = InStr(Start, RechnungPositionenStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenWert = Mid(RechnungPositionenStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1
                SpaltenWert = Replace(SpaltenWert, "|", vbNewLine)
                SpaltenTyp = rs.Fields(SpaltenName).Type

                If SpaltenTyp = ADODB.DataTypeEnum.adDouble Or SpaltenTyp = ADODB.DataTypeEnum.adBoolean Or SpaltenTyp = ADODB.DataTypeEnum.adNumeric Or SpaltenTyp = ADODB.DataTypeEnum.adDBTimeStamp Then  'NUMERIC Spalte
                    If SpaltenWert <> "" Then
                        rs.Fields(SpaltenName).Value = SpaltenWert
                    Else
                        rs.Fields(SpaltenName).Value = DBNull.Value
                    End If
                Else
                    rs.Fields(SpaltenName).Value = SpaltenWert
                End If


            Next
            rs.Update()
            rs.Close()
        Catch ex As Exception
            RecordsetSchliessen(rs)
            MsgBox(ex.Message & " / " & SpaltenName & " / " & SpaltenTyp)
        End Try
    End Sub

    ''' <summary>
    ''' RechnungenRichTextEmpfangen uses the same three-part layout as
    ''' LieferscheineRichTextEmpfangen. It writes one column of an existing invoice and ignores
    ''' unknown invoice numbers.
    ''' </summary>
    Public Sub RechnungenRichTextEmpfangen(ByVal RechnungenRichTextStringEmpfangen)
        RechnungenRichTextStringEmpfangen = Replace(RechnungenRichTextStringEmpfangen, "|", vbNewLine)
        Try
            Dim Start = 1
            Dim StartNeu As Integer
            StartNeu = InStr(Start, RechnungenRichTextStringEmpfangen, ";")
            Dim Spalte01 As String = Mid(RechnungenRichTextStringEmpfangen, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, RechnungenRichTextStringEmpfangen, ";")
            Dim Spalte02 As String = Mid(RechnungenRichTextStringEmpfangen, Start, StartNeu - Start)

            Dim Spalte03 As String = Right(RechnungenRichTextStringEmpfangen, Len(RechnungenRichTextStringEmpfangen) - StartNeu)
            SQL = "SELECT TOP 1 * FROM tbl_FA02_Rechnung WHERE (RechnungNr = N'" & Replace(Spalte01, "'", "''") & "')"
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            If rs.BOF = False Then
                rs.Fields(Spalte02).Value = Spalte03
                rs.Update()
            End If
            rs.Close()
        Catch ex As Exception
            RecordsetSchliessen(rs)
            MsgBox(ex.Message & " / " & SpaltenName & " / " & SpaltenTyp)
        End Try
    End Sub

    ''' <summary>
    ''' AdresseEmpfangen uses the same layout, looked up by AdressenNr.
    ''' </summary>
    Public Sub AdresseEmpfangen(ByVal AdresseStringEmpfang)
        Try
            Dim Start = 1
            Dim StartNeu As Integer = InStr(Start, AdresseStringEmpfang, ";")
            Dim Spalte01 As String = Mid(AdresseStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            StartNeu = InStr(Start, AdresseStringEmpfang, ";")
            Dim Spalte02 As String = Mid(AdresseStringEmpfang, Start, StartNeu - Start)
            Start = StartNeu + 1

            SQL = "SELECT * FROM tbl_AD_Adressen WHERE (AdressenNr = N'" & Replace(Spalte02, "'", "''") & "')"
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

            If rs.BOF Then
                rs.AddNew()
                rs.Fields(Spalte01).Value = Spalte02
            End If


            For i = 1 To 200
                StartNeu = InStr(Start, AdresseStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenName = Mid(AdresseStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1

                If SpaltenName = "OK_Geprueft" Then

                End If

                StartNeu = InStr(Start, AdresseStringEmpfang, ";")
                If StartNeu = 0 Then Exit For

                SpaltenWert = Mid(AdresseStringEmpfang, Start, StartNeu - Start)
                Start = StartNeu + 1
                SpaltenWert = Replace(SpaltenWert, "|", vbNewLine)
                SpaltenTyp = rs.Fields(SpaltenName).Type
                ' Here an empty value for a typed column is skipped entirely, so an existing row
                ' keeps its stored value instead of being set to NULL or False.
                If SpaltenTyp = ADODB.DataTypeEnum.adDouble Or SpaltenTyp = ADODB.DataTypeEnum.adBoolean Or SpaltenTyp = ADODB.DataTypeEnum.adNumeric Or SpaltenTyp = ADODB.DataTypeEnum.adDBTimeStamp Then  'NUMERIC Spalte
                    If SpaltenWert <> "" Then
                        rs.Fields(SpaltenName).Value = SpaltenWert
                    End If
                Else
                    rs.Fields(SpaltenName).Value = SpaltenWert
                End If


            Next
            rs.Update()
            rs.Close()
        Catch ex As Exception
            RecordsetSchliessen(rs)
            ' Only the exception text is shown here; the failing column name is not.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ArtikelSenden picks the articles whose sync flag M1 or M2 is set, depending on Mobil. Each
    ''' row's first 83 columns are sent as "Name;Value;" pairs in a message prefixed with
    ''' "client.Artikel.|". The flag is then reset to False through rs2, so the next call does not
    ''' select that article again. Finally a message with the row count is sent.
    ''' </summary>
    Public Sub ArtikelSenden(ByVal Mobil)
        Dim Spaltenindex As Integer = 0
        Dim Inhalt As String = ""
        Dim ZeichenInhalt As String = ""
        Try
            If Mobil = "client.Artikel.|M1" Then
                SQL = "SELECT tbl_L2_Artikel.* FROM tbl_L2_ArtikelSync INNER JOIN tbl_L2_Artikel ON tbl_L2_ArtikelSync.Artikel_Nr = tbl_L2_Artikel.Artikel_Nr AND tbl_L2_ArtikelSync.AdressenNrLieferant = tbl_L2_Artikel.AdressenNrLieferant WHERE(tbl_L2_ArtikelSync.M1 = 1)"
            End If
            If Mobil = "client.Artikel.|M2" Then
                SQL = "SELECT tbl_L2_Artikel.* FROM tbl_L2_ArtikelSync INNER JOIN tbl_L2_Artikel ON tbl_L2_ArtikelSync.Artikel_Nr = tbl_L2_Artikel.Artikel_Nr AND tbl_L2_ArtikelSync.AdressenNrLieferant = tbl_L2_Artikel.AdressenNrLieferant WHERE(tbl_L2_ArtikelSync.M2 = 1)"
            End If

            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            While rs.EOF = False
                Spaltenindex = 0
                Inhalt = ""
                ' Columns are addressed by position 0 to 82. A table with fewer columns makes
                ' Fields throw; columns beyond the 83rd are not sent.
                For i = 1 To 83
                    ' A NULL value is sent as an empty value, giving "Name;;".
                    If Not rs.Fields(Spaltenindex).Value Is DBNull.Value Then
                        ' For Text01, Text02 and Text01_S, ";" becomes "," and line breaks become
                        ' "|". This keeps the receiver's split on ";" intact and matches the "|"
                        ' decoding in the Empfangen methods. Other columns are sent unchanged.
                        If rs.Fields(Spaltenindex).Name = "Text01" Or rs.Fields(Spaltenindex).Name = "Text02" Or rs.Fields(Spaltenindex).Name = "Text01_S" Then
                            ZeichenInhalt = Replace(rs.Fields(Spaltenindex).Value, ";", ",")
                            If Inhalt <> "" Then
                                Inhalt = Inhalt & rs.Fields(Spaltenindex).Name + ";" + Replace(ZeichenInhalt, vbNewLine, "|") & ";"
                            Else
                                Inhalt = rs.Fields(Spaltenindex).Name + ";" + Replace(ZeichenInhalt, vbNewLine, "|") & ";"
                            End If
                        Else
                            If Inhalt <> "" Then
                                Inhalt = Inhalt & rs.Fields(Spaltenindex).Name & ";" & rs.Fields(Spaltenindex).Value & ";"
                            Else
                                Inhalt = rs.Fields(Spaltenindex).Name & ";" & rs.Fields(Spaltenindex).Value & ";"
                            End If
                        End If
                    Else
                        Inhalt = Inhalt & rs.Fields(Spaltenindex).Name + ";" + ";"
                    End If

                    Spaltenindex = Spaltenindex + 1
                Next
                ' Each article is sent as its own message before its flag is cleared.
                bas_SendenEmpfangen.Senden("client.Artikel.|" + Inhalt)

                If Mobil = "client.Artikel.|M1" Then
                    ' Appending "" turns a NULL key into an empty string before Replace, and
                    ' apostrophes are doubled for the literal.
                    SQL2 = "SELECT M1 FROM tbl_L2_ArtikelSync WHERE (Artikel_Nr = N'" & Replace(rs.Fields("Artikel_Nr").Value & "", "'", "''") & "') and (AdressenNrLieferant = N'" & Replace(rs.Fields("AdressenNrLieferant").Value & "", "'", "''") & "')"
                    rs2.Open(SQL2, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
                    If rs2.BOF = False Then
                        rs2.Fields("M1").Value = False
                        rs2.Update()
                    End If
                    rs2.Close()
                End If

                If Mobil = "client.Artikel.|M2" Then
                    SQL2 = "SELECT M2 FROM tbl_L2_ArtikelSync WHERE (Artikel_Nr = N'" & Replace(rs.Fields("Artikel_Nr").Value & "", "'", "''") & "') and (AdressenNrLieferant = N'" & Replace(rs.Fields("AdressenNrLieferant").Value & "", "'", "''") & "')"
                    rs2.Open(SQL2, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
                    If rs2.BOF = False Then
                        rs2.Fields("M2").Value = False
                        rs2.Update()
                    End If
                    rs2.Close()
                End If

                rs.MoveNext()
            End While
            ' RecordCount gives the number of selected rows because a keyset cursor was opened.
            bas_SendenEmpfangen.Senden("client.Anzahl.Artikel|Artikelanzahl empfangen: " & rs.RecordCount)
            rs.Close()
        Catch ex As Exception
            ' Both recordsets are cleaned up because the error may have happened while either one
            ' was open, and both are shared with later calls.
            RecordsetSchliessen(rs2)
            RecordsetSchliessen(rs)
            MsgBox("Artikel senden: " & ex.Message)
        End Try
    End Sub

End Module
