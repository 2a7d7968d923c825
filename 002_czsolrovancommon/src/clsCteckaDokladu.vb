''' <summary>
''' Reads identity-document machine-readable text from a serial-port reader and turns it into an
''' OPStructure record. The constructor starts a background thread that polls the port while the
''' shared flag mCekej is true, and collects each framed read. It raises NactenyDokladRaw with the
''' text and passes the characters to rozparsuj. rozparsuj cleans and splits the lines, picks the
''' layout from the line count and length, slices fixed positions into the record, and raises
''' NactenyDoklad. Simuluj feeds text into the same parser on the caller's thread, while port reads
''' raise both events on the background thread.
''' </summary>
Public Class clsCteckaDokladu
    Public Event NactenyDoklad(Doklad As OPStructure)
    Public Event NactenyDokladRaw(Data As String)
    ''' <summary>
    ''' The default is overwritten by the constructor before the reader thread starts, so the thread
    ''' always opens the port given to New.
    ''' </summary>
    Private mPort As Integer = 6
    ''' <summary>
    ''' Shared, so this one flag keeps the read loop of every instance running.
    ''' </summary>
    Private Shared mCekej As Boolean = True
    Public Enum TypDokladuEnum
        OP
        Pas
        Neznamy
    End Enum
    Public Enum FormatEnum
        ID1_3x30
        ID2_2x36
        ID3_2x44
        ID4_2x34
    End Enum
    Public Structure OPStructure
        Public Property Obcanstvi As String
        Public Property Jmeno As String
        Public Property Prijmeni As String
        Public Property CisloDokladu As String
        Public Property RC As String
        Public Property DatumNarozeni As Date
        ''' <summary>
        ''' M/F
        ''' </summary>
        Public Property Pohlavi As String
        Public Property PlatbnostDo As Date
        Public Property TypDokladu As TypDokladuEnum
        Public Property FormatDokladu As FormatEnum
    End Structure
    ''' <summary>
    ''' The thread opens the port itself, so a failure to open is only logged and the thread ends;
    ''' the caller gets no exception and no event.
    ''' </summary>
    Public Sub New(Port As Integer)
        mPort = Port
        Dim TH As New Threading.Thread(AddressOf CekejNaSignal)
        TH.IsBackground = True
        TH.Start()
    End Sub
    ''' <summary>
    ''' MsgBox blocks the calling thread, so when this is called from the read loop, reading pauses
    ''' until the user closes the box.
    ''' </summary>
    Private Sub ZapisChybu(Chyba As String, Title As String, Message As String)
        MsgBox(Chyba, MsgBoxStyle.Critical, Title)
        clsLogError.LogError(New Exception(Chyba), Message)
    End Sub
    Private Sub CekejNaSignal()
        Dim SP As IO.Ports.SerialPort = Nothing
        Dim MyByte() As Byte
        Try
            MyByte = New Byte(100) {}
            ' The port is opened at 9600 baud, 8 data bits, no parity and one stop bit; the name
            ' is formed as "COM" plus the number, e.g. 6 gives "COM6".
            SP = New IO.Ports.SerialPort("COM" & mPort, 9600, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
            Using SP
                With SP
                    .DtrEnable = False
                    .Handshake = IO.Ports.Handshake.None
                    .ReadBufferSize = 1024
                    .RtsEnable = True
                    .Open()
                End With
                Dim Data As String
                While mCekej
                    Data = ""
                    Dim Pos As Integer
                    Dim ZapBytes As String = ""
                    ' The port is polled every 100 ms, and whatever bytes are waiting form one
                    ' read. A read that starts with 28 keeps waiting while more bytes arrive
                    ' until its last byte is 29.
                    If SP.BytesToRead > 0 Then
                        Pos = 0
                        MyByte = New Byte(100) {}
                        While SP.BytesToRead > 0
                            ' The buffer starts with 101 bytes and doubles whenever it is full,
                            ' e.g. 101, then 202, then 404, so a long read is never cut off.
                            If Pos = MyByte.Length Then Array.Resize(MyByte, Pos * 2)
                            MyByte(Pos) = SP.ReadByte
                            Pos = Pos + 1
                            If SP.BytesToRead = 0 AndAlso MyByte(0) = 28 AndAlso MyByte(Pos - 1) <> 29 Then Threading.Thread.Sleep(100)
                        End While
                        ' The buffer is trimmed to the bytes actually read, so the frame check
                        ' below sees the real last byte.
                        Array.Resize(MyByte, Pos)
                        ' A read that ended without 29 (for example after the 100 ms wait brought
                        ' nothing more) is dropped without any event.
                        If MyByte(0) = 28 AndAlso MyByte(MyByte.Length - 1) = 29 Then
                            ' The array gets Length-2 slots but only Length-4 are filled: bytes 2
                            ' to Length-3 are copied, skipping the first two and the last two
                            ' bytes. For a 10-byte frame, bytes 2..7 go to slots 0..5, and slots 6
                            ' and 7 stay Chr(0), which rozparsuj strips.
                            Dim TextArr(MyByte.Length - 3) As Char
                            For i = 0 To MyByte.Length - 5
                                TextArr(i) = Chr(MyByte(i + 2))
                            Next
                            If Not (TextArr Is Nothing) Then
                                RaiseEvent NactenyDokladRaw(New String(TextArr))
                            End If
                            rozparsuj(TextArr)
                        End If
                    End If
                    Threading.Thread.Sleep(100)
                End While
            End Using
        Catch ex As Exception
            ' Any exception ends the loop for good, and the Finally closes the port; the thread
            ' does not restart.
            clsLogError.LogError(ex, "COM" & mPort)
        Finally
            If Not (SP Is Nothing) Then
                SP.Close()
                SP = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Exceptions are swallowed here, and rozparsuj reports its own errors through message boxes
    ''' and the log.
    ''' </summary>
    Public Sub Simuluj(Data As String)
        Try
            rozparsuj(Data.ToCharArray)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub rozparsuj(Znaky() As Char)
        Try
            Dim Vystup As String = New String(Znaky)
            ' An asterisk in the text stops parsing before any event is raised; the user is told
            ' to read the document again.
            If Vystup.Contains("*") Then
                ZapisChybu("Některé znaky na dokladu se nepodařilo přečíst. Zavřete tento dialog a opakujte načtení dokladu. Ověřte, prosím, že doklad obsahuje strojově čitelné údaje a že je doklad protažen těmito údaji k Vám. Dále, prosím, zkontrolujte, že část dokladu se strojově čitelnými údaji není znečištěna či poškozena.", "Nečitelné znaky na dokladu", New String(Znaky))
                Exit Sub
            End If
            ' Line breaks are unified to CR and Chr(0) and Chr(16) are removed before splitting.
            ' Empty entries are dropped, so blank lines do not change the line count that selects
            ' the format.
            Vystup = Vystup.Replace(vbCrLf, vbCr)
            Vystup = Vystup.Replace(Chr(0), "")
            Vystup = Vystup.Replace(Chr(16), "")

            Dim Plneni() As String = Vystup.Split({vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Dim Struct As New OPStructure
            Select Case Plneni(0).First
                Case "P"c
                    Struct.TypDokladu = TypDokladuEnum.Pas
                Case "I"c
                    Struct.TypDokladu = TypDokladuEnum.OP
                Case Else
                    Struct.TypDokladu = TypDokladuEnum.Neznamy
            End Select

            Dim RadkuCelkem = Plneni.Length
            Dim RadkuDelka = Plneni(0).Length

            ' The format is chosen from the number of lines and the length of the first line only.
            ' The 3x30 layout accepts three or more lines; each 2-line layout needs exactly two.
            If RadkuCelkem >= 3 AndAlso RadkuDelka = 30 Then
                ''''''''''''''''''''''' ID1 – formát 3x30'''''''''''''''''''
                Struct.FormatDokladu = FormatEnum.ID1_3x30
            ElseIf RadkuCelkem = 2 AndAlso RadkuDelka = 36 Then
                ''''''''''''''''''''''''''''' ID2 – formát 2x36'''''''''''''''''''''''
                Struct.FormatDokladu = FormatEnum.ID2_2x36
            ElseIf RadkuCelkem = 2 AndAlso RadkuDelka = 34 Then
                ''''''''''''''''''''''' ID4 – formát 2x34'''''''''''''''''''''''
                Struct.FormatDokladu = FormatEnum.ID4_2x34
            ElseIf RadkuCelkem = 2 AndAlso RadkuDelka = 44 Then
                ''''''''''''''''''''''' ID3 – formát 2x44'''''''''''''''''''''''
                Struct.FormatDokladu = FormatEnum.ID3_2x44
            Else
                ZapisChybu("Nesprávný formát vstupního řetězce" & vbNewLine & "Načteno " & RadkuCelkem & "x" & RadkuDelka & "znaků." & vbNewLine & "Akceptovatelné formáty: 3x30, 2x34, 2x36, 2x44. ", "Nesprávný formát načteného dokladu", New String(Znaky))
                Exit Sub
            End If
            Struct.RC = ""

            Select Case Struct.FormatDokladu
                Case FormatEnum.ID2_2x36, FormatEnum.ID3_2x44, FormatEnum.ID4_2x34
                    Dim JmenoAPrijmeni As String
                    Dim Vypršel As String
                    If Plneni(0).Substring(0, 5) = "IDFRA" Then
                        ZpracujJmenoAPrijmeni(Struct, Plneni(0).Substring(5, 25).TrimEnd({"<"c}) & "<<" & Plneni(1).Substring(13, 14).TrimEnd({"<"c}).Replace("<<", "<"))

                        Struct.CisloDokladu = Plneni(1).Substring(0, 12)
                        Struct.DatumNarozeni = Date.ParseExact(Plneni(1).Substring(27, 6), "yyMMdd", Nothing)
                        ' The two-digit year can parse into the future. Such a date is moved back
                        ' a century, e.g. a birth date that parses as 2080 becomes 1980.
                        If Struct.DatumNarozeni > Today Then Struct.DatumNarozeni = Struct.DatumNarozeni.AddYears(-100)
                        Struct.Pohlavi = Plneni(1).Substring(34, 1)
                        Struct.Obcanstvi = "FRA"
                    Else


                        JmenoAPrijmeni = Plneni(0).Substring(5).TrimEnd({"<"c})
                        ZpracujJmenoAPrijmeni(Struct, JmenoAPrijmeni)
                        Struct.CisloDokladu = Plneni(1).Substring(0, 9).TrimEnd({"<"c}).Replace("<", " ")
                        Struct.Obcanstvi = Plneni(1).Substring(10, 3).TrimEnd({"<"c})
                        Struct.DatumNarozeni = Date.ParseExact(Plneni(1).Substring(13, 6), "yyMMdd", Nothing)
                        If Struct.DatumNarozeni > Today Then Struct.DatumNarozeni = Struct.DatumNarozeni.AddYears(-100)

                        Struct.Pohlavi = Plneni(1).Substring(20, 1)
                        Vypršel = Plneni(1).Substring(21, 6)
                        Try
                            Struct.PlatbnostDo = Date.ParseExact(Vypršel, "yyMMdd", Nothing)
                        Catch ex As Exception
                            ' An unparseable expiry is replaced by a far date instead of failing
                            ' the whole read.
                            Struct.PlatbnostDo = #1/1/2100# 'Platnost občanky není důležitá
                        End Try

                        Select Case Struct.Obcanstvi
                            Case "CZE", "SVK"
                                If Struct.FormatDokladu = FormatEnum.ID3_2x44 Then
                                    Struct.RC = Plneni(1).Substring(28, 10).Replace("<", "")
                                Else
                                    If Struct.Pohlavi = "F" Then
                                        ' Month + 50 is added before concatenation, because +
                                        ' binds tighter than &. A woman born 7 March 1985 gives
                                        ' "85" & 53 & "07" = "855307", and the four characters
                                        ' from position 28, without fillers, are then appended.
                                        Struct.RC = Struct.DatumNarozeni.ToString("yy") & Struct.DatumNarozeni.Month + 50 & Struct.DatumNarozeni.ToString("dd")
                                    Else
                                        Struct.RC = Struct.DatumNarozeni.ToString("yyMMdd")
                                    End If
                                    Struct.RC = Struct.RC & Plneni(1).Substring(28, 4).Replace("<", "")
                                End If
                        End Select
                    End If
                Case FormatEnum.ID1_3x30
                    Struct.CisloDokladu = Plneni(0).Substring(5, 9).TrimEnd({"<"c}).Replace("<", " ")
                    Struct.DatumNarozeni = Date.ParseExact(Plneni(1).Substring(0, 6), "yyMMdd", Nothing)
                    If Struct.DatumNarozeni > Today Then Struct.DatumNarozeni = Struct.DatumNarozeni.AddYears(-100)
                    Struct.Pohlavi = Plneni(1).Substring(7, 1)
                    Dim Platnost As String = Plneni(1).Substring(8, 6)
                    ' "444444" in the expiry field is turned into a far date instead of being
                    ' parsed.
                    If Platnost = "444444" Then
                        Struct.PlatbnostDo = #1/1/2100# 'Platnost dokladu není důležitá
                    Else
                        Struct.PlatbnostDo = Date.ParseExact(Platnost, "yyMMdd", Nothing)
                    End If
                    Struct.Obcanstvi = Plneni(1).Substring(15, 3).TrimEnd({"<"c})
                    ZpracujJmenoAPrijmeni(Struct, Plneni(2).TrimEnd({"<"c}))
                    Select Case Struct.Obcanstvi
                        Case "CZE", "SVK"
                            Struct.RC = Plneni(0).Substring(15, 10).Replace("<", "")
                        Case "BEL"
                            Struct.CisloDokladu = Struct.CisloDokladu & Plneni(0).Substring(15, 3).Replace("<", "")
                    End Select
            End Select
            Select Case Struct.Obcanstvi
                Case "D"
                    Struct.Obcanstvi = "DEU"
                Case "SVK"
                    ' A 9-character Slovak number with a space at index 6 has its two parts
                    ' swapped, e.g. "ABCDEF GH" becomes "GH ABCDEF".
                    If (Struct.CisloDokladu.Length = 9 AndAlso Struct.CisloDokladu.Substring(6, 1) = " ") Then
                        Struct.CisloDokladu = Struct.CisloDokladu.Substring(7) & " " & Struct.CisloDokladu.Substring(0, 6)
                    End If
            End Select
            ' Surnames are already in proper case here, so a female Czech or Slovak "Novakova"
            ' becomes "Novaková".
            If Struct.Pohlavi = "F" AndAlso (Struct.Obcanstvi = "CZE" Or Struct.Obcanstvi = "SVK") AndAlso Struct.Prijmeni.EndsWith("a") Then
                Struct.Prijmeni = Struct.Prijmeni.Substring(0, Struct.Prijmeni.Length - 1) & "á"
            End If
            If Struct.Pohlavi = "F" Then Struct.Pohlavi = "Z"

            RaiseEvent NactenyDoklad(Struct)
        Catch ex As Exception
            ' Any slicing or date-parsing failure, e.g. a line shorter than an expected position,
            ' ends here. The user sees the message, the raw text is logged, and no event is
            ' raised.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Doklad se nepodařilo zpracovat")
            clsLogError.LogError(ex, New String(Znaky))
        End Try
    End Sub
    ''' <summary>
    ''' ByRef is required because OPStructure is a value type; without it, the name fields would be
    ''' set on a copy.
    ''' </summary>
    Private Sub ZpracujJmenoAPrijmeni(ByRef Doklad As OPStructure, PrijmeniAJmeno As String)
        Dim Pozice = PrijmeniAJmeno.IndexOf("<<")
        ' A position of 0 counts as no separator, so text starting with "<<" is kept whole as the
        ' surname. Otherwise "NOVAKOVA<<JANA<MARIE" gives surname "Novakova" and given names "Jana
        ' Marie".
        If Pozice <= 0 Then
            Doklad.Prijmeni = PrijmeniAJmeno
            Doklad.Jmeno = ""
        Else
            Doklad.Prijmeni = PrijmeniAJmeno.Substring(0, Pozice)
            Doklad.Jmeno = PrijmeniAJmeno.Substring(Pozice + 2)
        End If
        Doklad.Prijmeni = StrConv(Doklad.Prijmeni.Replace("<", " "), vbProperCase)
        Doklad.Jmeno = StrConv(Doklad.Jmeno.Replace("<", " "), vbProperCase)

    End Sub

    Public Sub Konec()
        Me.Finalize()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            ' The number is converted to text with any "COM" removed and converted back, so the
            ' value given to New is returned.
            Return Replace(mPort, "COM", "")
        End Get
    End Property
End Class
