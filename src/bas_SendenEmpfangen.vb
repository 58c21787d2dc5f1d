''' <summary>
''' Main calls DatabaseIniAuslesen and DatenbankVerbindung, then Empfangen listens on port 4711 on
''' every address and serves one connection at a time, forever. Each UTF-8 line goes to
''' ZeileVerarbeiten, which splits it at the first "|". For "client.Lizenz.|4711" the key is
''' "client.Lizenz." (14 characters), and Mid from position 16 gives "4711". Unknown keys are
''' ignored, and the article key gets the whole line. Replies go through Senden to the shared
''' Schreiber, which belongs to the current connection, writes UTF-8 without a byte order mark and
''' flushes each line. An exception while serving a connection is swallowed, and the loop accepts
''' the next one.
''' </summary>
Module bas_SendenEmpfangen

    Const Port As Integer = 4711
    Dim Schreiber As System.IO.StreamWriter

    Public Sub Main()
        DatabaseIniAuslesen()
        DatenbankVerbindung()
        Empfangen()
    End Sub

    Public Sub Senden(ByVal Text)
        Schreiber.WriteLine(Text)
    End Sub

    Public Sub Empfangen()
        Dim Listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, Port)
        Listener.Start()
        Do
            Using Client = Listener.AcceptTcpClient()
                Try
                    Dim Leser As New System.IO.StreamReader(Client.GetStream(), System.Text.Encoding.UTF8)
                    Schreiber = New System.IO.StreamWriter(Client.GetStream(), New System.Text.UTF8Encoding(False))
                    Schreiber.AutoFlush = True
                    Dim Zeile As String = Leser.ReadLine()
                    While Not Zeile Is Nothing
                        ZeileVerarbeiten(Zeile)
                        Zeile = Leser.ReadLine()
                    End While
                Catch ex As Exception

                End Try
            End Using
        Loop
    End Sub

    Public Sub ZeileVerarbeiten(ByVal Zeile As String)
        Dim Kennung As String = Split(Zeile, "|")(0)
        Dim Daten As String = Mid(Zeile, Len(Kennung) + 2)
        Select Case Kennung
            Case "client.Lizenz."
                Senden("client.Lizenz.|" & LizenzAuslesen(Daten))
            Case "client.Lieferschein."
                LieferscheineEmpfangen(Daten)
            Case "client.LieferscheinPositionen."
                LieferscheinePositionenEmpfangen(Daten)
            Case "client.LieferscheinRichText."
                LieferscheineRichTextEmpfangen(Daten)
            Case "client.Rechnung."
                RechnungenEmpfangen(Daten)
            Case "client.RechnungPositionen."
                RechnungenPositionenEmpfangen(Daten)
            Case "client.RechnungRichText."
                RechnungenRichTextEmpfangen(Daten)
            Case "client.Adresse."
                AdresseEmpfangen(Daten)
            Case "client.Artikel."
                ArtikelSenden(Zeile)
        End Select
    End Sub

End Module
