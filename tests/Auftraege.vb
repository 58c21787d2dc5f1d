' The jobs J0-J11 of ../shared/NOTES.md: Sub Main runs as the program starts it, a device talks to it
' on port 4711, and what the jobs wrote is read back from MariaDB.
Public Class Auftraege
    ''' <summary>
    ''' Database.ini sits in the test binary's folder; the connection test rewrites it and puts the
    ''' original back in Finally, so the other tests keep the same settings.
    ''' </summary>
    Shared ReadOnly IniPfad As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database.ini")

    Shared Sub New()
        ' The background thread keeps the endless accept loop from holding the test process open.
        ' The probe loop then tries up to 100 times, 100 ms apart, until the listener accepts;
        ' each probe sends nothing, so the server reads Nothing at once and moves on.
        Dim Server As New Threading.Thread(AddressOf bas_SendenEmpfangen.Main) With {.IsBackground = True}
        Server.Start()
        For i = 1 To 100
            Try
                Using New Net.Sockets.TcpClient("localhost", 4711)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ' Sends the lines as a device, closes its side and returns every reply line.
    Shared Function Geraet(ParamArray Zeilen() As String) As String()
        Using Client As New Net.Sockets.TcpClient("localhost", 4711)
            Dim Schreiber As New IO.StreamWriter(Client.GetStream())
            For Each Zeile In Zeilen
                Schreiber.WriteLine(Zeile)
            Next
            Schreiber.Flush()
            ' Shutting the send side makes the server's ReadLine return Nothing after the last
            ' line, so it closes the connection; without this, ReadToEnd would wait forever.
            Client.Client.Shutdown(Net.Sockets.SocketShutdown.Send)
            ' Removing empty entries drops the piece after the final newline, so a connection with
            ' no reply gives an empty array.
            Return New IO.StreamReader(Client.GetStream()).ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ' Runs SQL (values as @0, @1, ...) as the OS user and returns its first row, or Nothing.
    Shared Function Datenbank(ByVal SQL As String, ParamArray Werte() As Object) As Object()
        ' This connection is separate from the program's own: it logs in as root over the local
        ' socket, so the checks see what the jobs wrote.
        Using Verbindung As New MySqlConnection("Server=/run/mysqld/mysqld.sock;Protocol=Unix;User ID=root;Database=ERP")
            Verbindung.Open()
            Dim Befehl As New MySqlCommand(SQL, Verbindung)
            For i = 0 To Werte.Length - 1
                Befehl.Parameters.AddWithValue("@" & i, Werte(i))
            Next
            Using Leser = Befehl.ExecuteReader()
                If Not Leser.Read() Then Return Nothing
                Dim Zeile(Leser.FieldCount - 1) As Object
                Leser.GetValues(Zeile)
                Return Zeile
            End Using
        End Using
    End Function

    <Fact>
    Sub DatabaseIni_mit_entschluesseltem_Kennwort()
        Assert.Equal("localhost", IniAuslesen(IniPfad, "[ServerHaupt]"))
        ' SQLKennwort applied to the stored [Kennwort] value must give the plain password, and a
        ' missing section reads as an empty string.
        Assert.Equal("Lager7", SQLKennwort(IniAuslesen(IniPfad, "[Kennwort]")))
        Assert.Equal("", IniAuslesen(IniPfad, "[Fehlt]"))
    End Sub

    Shared Sub IniSchreiben(ByVal Inhalt As String)
        IO.File.WriteAllText(IniPfad, Inhalt)
        ' Rerunning the program's reading and connecting makes later calls such as LizenzAuslesen
        ' use the new file.
        DatabaseIniAuslesen()
        DatenbankVerbindung()
    End Sub

    <Fact>
    Sub Verbindung_mit_Anmeldung_oder_integriert()
        Datenbank("DELETE FROM tbl_S_ServiceBerechtigung01")
        Datenbank("INSERT INTO tbl_S_ServiceBerechtigung01 VALUES (@0, @1)", "1000", "M1")
        Dim Original = IO.File.ReadAllText(IniPfad)
        Try
            ' The failed login goes to MsgBox, which throws with no display.
            Assert.Throws(Of TypeInitializationException)(Sub() IniSchreiben(Original.Replace("wjBTdL", "wjBTdX")))
            ' After the failed login LizenzAuslesen gives an empty string; with "mobil" removed it
            ' gives FEHLER again, so that connection works.
            Assert.Equal("", LizenzAuslesen("1"))
            IniSchreiben(Original.Replace("mobil", ""))
            Assert.Equal("FEHLER", LizenzAuslesen("1"))
        Finally
            IniSchreiben(Original)
        End Try
        Assert.Equal("FEHLER", LizenzAuslesen("1"))
    End Sub

    <Fact>
    Sub Lizenz_FEHLER_oder_leer_und_fremde_Kennung_bleibt_liegen()
        Datenbank("DELETE FROM tbl_S_ServiceBerechtigung01")
        ' The unknown key gets no reply and the connection goes on, so the only reply line is the
        ' Lizenz answer, which is empty while the permission table is empty.
        Assert.Equal({"client.Lizenz.|"}, Geraet("client.Unbekannt.|4711", "client.Lizenz.|4711"))
        Datenbank("INSERT INTO tbl_S_ServiceBerechtigung01 VALUES (@0, @1)", "1000", "M1")
        Assert.Equal({"client.Lizenz.|FEHLER"}, Geraet("client.Lizenz.|4711"))
    End Sub

    <Theory>
    <InlineData("client.Lieferschein.|LieferscheinNr;", "tbl_FA02_Lieferschein")>
    <InlineData("client.Rechnung.|RechnungNr;", "tbl_FA02_Rechnung")>
    Sub Kopf_einfuegen_dann_aendern(ByVal Zeile As String, ByVal Tabelle As String)
        Datenbank("DELETE FROM " & Tabelle)
        ' A line naming an unknown column must not disturb the later steps; at the end the table
        ' holds exactly one row.
        Geraet(Zeile & "K-1;Unbekannt;1;")
        ' Fields come as name;value pairs: "|" in a text becomes CRLF, "1" becomes True, and the
        ' numbers read back as decimal 12.5 and double 2.
        Geraet(Zeile & "K-1;AdressenNr;A-1;Betrag;12.5;Menge;2;geprueft02;1;Text01;a|b;")
        Assert.Equal({CObj("A-1"), 12.5D, 2.0, True, "a" & vbCrLf & "b"}, Datenbank("SELECT AdressenNr, Betrag, Menge, geprueft02, Text01 FROM " & Tabelle))
        ' A second line for the same number updates the row instead of inserting one. An empty
        ' value gives NULL for the numbers and False for geprueft02.
        Geraet(Zeile & "K-1;Betrag;;Menge;;geprueft02;;")
        Assert.Equal({CObj(1L), DBNull.Value, DBNull.Value, False}, Datenbank("SELECT (SELECT COUNT(*) FROM " & Tabelle & "), Betrag, Menge, geprueft02 FROM " & Tabelle))
    End Sub

    <Theory>
    <InlineData("client.LieferscheinPositionen.|x;x;LieferscheinNr;", "tbl_FA02_Lieferschein_Positionen")>
    <InlineData("client.RechnungPositionen.|x;x;RechnungNr;", "tbl_FA02_Rechnung_Positionen")>
    Sub Positionen_nach_Nummer_und_Pos(ByVal Zeile As String, ByVal Tabelle As String)
        Datenbank("DELETE FROM " & Tabelle)
        Geraet(Zeile & "K-1;Pos;1;Menge;Zwei;")
        ' The three lines run in order over one connection, and rows are found by number and Pos.
        ' The third line sets Menge of Pos 1 to NULL while its Preis 3.5 stays, giving 1:NULL:3.50
        ' and 2:4:NULL.
        Geraet(Zeile & "K-1;Pos;1;Menge;2;Preis;3.5;", Zeile & "K-1;Pos;2;Menge;4;", Zeile & "K-1;Pos;1;Menge;;")
        Assert.Equal("1:NULL:3.50,2:4:NULL", Datenbank("SELECT GROUP_CONCAT(CONCAT_WS(':', Pos, IFNULL(Menge, 'NULL'), IFNULL(Preis, 'NULL')) ORDER BY Pos) FROM " & Tabelle)(0))
    End Sub

    <Theory>
    <InlineData("client.LieferscheinRichText.|", "tbl_FA02_Lieferschein", "LieferscheinNr")>
    <InlineData("client.RechnungRichText.|", "tbl_FA02_Rechnung", "RechnungNr")>
    Sub RichText_in_die_Spalte_des_Kopfes(ByVal Zeile As String, ByVal Tabelle As String, ByVal Nummer As String)
        Datenbank("DELETE FROM " & Tabelle)
        Datenbank("INSERT INTO " & Tabelle & " (" & Nummer & ") VALUES (@0)", "K-1")
        Geraet(Zeile & "K-1;Unbekannt;x")
        ' Everything after the column name is the text, semicolons included, with "|" turned into
        ' CRLF. K-9 has no header row, so that line adds none and the count stays 1.
        Geraet(Zeile & "K-1;Text01;Zeile 1|Zeile 2; mit Semikolon", Zeile & "K-9;Text01;nichts")
        Assert.Equal({CObj(1L), "Zeile 1" & vbCrLf & "Zeile 2; mit Semikolon"}, Datenbank("SELECT (SELECT COUNT(*) FROM " & Tabelle & "), Text01 FROM " & Tabelle))
    End Sub

    <Fact>
    Sub Adresse_einfuegen_dann_aendern()
        Datenbank("DELETE FROM tbl_AD_Adressen")
        Geraet("client.Adresse.|AdressenNr;A-1;Unbekannt;1;")
        ' Unlike the header jobs, an empty value here leaves the column as it was: Rabatt stays 3
        ' and OK_Geprueft stays True, while Ort is set and Name1 is kept.
        Geraet("client.Adresse.|AdressenNr;A-1;Name1;Muster|GmbH;Rabatt;3;OK_Geprueft;1;", "client.Adresse.|AdressenNr;A-1;Ort;Berlin;Rabatt;;OK_Geprueft;;")
        Assert.Equal({CObj(1L), "Muster" & vbCrLf & "GmbH", "Berlin", 3.0, True}, Datenbank("SELECT (SELECT COUNT(*) FROM tbl_AD_Adressen), Name1, Ort, Rabatt, OK_Geprueft FROM tbl_AD_Adressen"))
    End Sub

    <Fact>
    Sub Artikel_fuer_M1_senden_und_Kennzeichen_loeschen()
        Datenbank("DELETE FROM tbl_L2_Artikel")
        Datenbank("DELETE FROM tbl_L2_ArtikelSync")
        Datenbank("INSERT INTO tbl_L2_Artikel (Artikel_Nr, AdressenNrLieferant, Text01) VALUES (@0, @2, @3), (@1, @2, NULL)", "A-1", "A-2", "L-1", "a;b" & vbCrLf & "c")
        Datenbank("INSERT INTO tbl_L2_ArtikelSync VALUES (@0, @2, TRUE, TRUE), (@1, @2, FALSE, TRUE)", "A-1", "A-2", "L-1")
        ' Only A-1 is sent for M1, with its semicolon turned into a comma and its line break into
        ' "|", followed by a count line. Afterwards no article has M1 set, while M2 is left as it
        ' was.
        Dim Antwort = Geraet("client.Artikel.|M1")
        Assert.Equal(2, Antwort.Length)
        Assert.StartsWith("client.Artikel.|Artikel_Nr;A-1;AdressenNrLieferant;L-1;Text01;a,b|c;Text02;;", Antwort(0))
        ' Each of the 83 fields adds two semicolons, one after the name and one after the value.
        Assert.Equal(2 * 83, Split(Antwort(0), ";").Length - 1)
        Assert.Equal("client.Anzahl.Artikel|Artikelanzahl empfangen: 1", Antwort(1))
        Assert.Equal("A-1:0:1,A-2:0:1", Datenbank("SELECT GROUP_CONCAT(CONCAT_WS(':', Artikel_Nr, M1, M2) ORDER BY Artikel_Nr) FROM tbl_L2_ArtikelSync")(0))
        ' A device that drops the connection at once: a send fails, and the next request is still served.
        Using Client As New Net.Sockets.TcpClient("localhost", 4711)
            Dim Anfrage = System.Text.Encoding.UTF8.GetBytes("client.Artikel.|M2" & vbCrLf)
            Client.GetStream().Write(Anfrage, 0, Anfrage.Length)
        End Using
        ' The dropped M2 request must not have stopped the server: this one still ends with the
        ' count line.
        Assert.StartsWith("client.Anzahl.Artikel|", Geraet("client.Artikel.|M2").Last())
    End Sub

End Class
