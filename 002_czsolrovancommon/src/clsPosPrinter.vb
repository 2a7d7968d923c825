Imports Microsoft.PointOfService
''' <summary>
''' Tiskárna účtenek z OPOS aliasu definovaného v konfiguračním souboru – viz třída clsNastaveni.
''' </summary>
Public Class clsPosPrinter
    Implements iZnakovaTiskarna
    ''' <summary>
    ''' Vlastní Tiskárna, nemusí existovat
    ''' </summary>
    Private mPrinter As PosPrinter = Nothing
    Private mPrinterSyncLock As New Object
    Private mLineLength As Integer = -1
    Private Const ESC = Chr(27)
    ''' <summary>
    ''' Pokud není prázdný, všechny tisknuté texty jsou vloženy i do souboru této cesty.
    ''' </summary>
    Private mLogPath As String = String.Empty
    ''' <summary>
    ''' Pokud je True, vkládá se na začátek každého tištěného dokladu text 
    ''' </summary>
    Private mTestovaci As Boolean = False

    ''' <param name="LogicalName">Název OPOS aliasu, převážně hodnoty "isPosPrinter" anebo "isPosPrinterOVCR"</param>
    Sub New(LogicalName As String)
        Dim posExplorer As PosExplorer = Nothing
        Try
            ' If the device is not found, mPrinter stays Nothing and the Print calls do nothing.
            posExplorer = New PosExplorer
        Catch ex As Exception
            clsLogError.LogError(ex, "Patrně není v iskam.exe.config element configuration/runtime/NetFx40_LegacySecurityPolicy nastaven na Enabled=""true"".")
            Return
        End Try
        Dim posDeviceInfo As DeviceInfo = posExplorer.GetDevice("PosPrinter", LogicalName)
        If Not (posDeviceInfo Is Nothing) Then mPrinter = posExplorer.CreateInstance(posDeviceInfo)
    End Sub
    ''' <summary>
    ''' Vrací počet znaků na řádku pokud je známý, jinak -1
    ''' </summary>
    Public ReadOnly Property LineLength As Integer Implements iZnakovaTiskarna.LineLength
        Get
            ' The lock is shared with PrintCore, so reading the width never opens the device
            ' during a print job. The value is cached after the first read.
            If mLineLength < 0 Then
                SyncLock mPrinterSyncLock
                    Try
                        mPrinter.Open()
                        mPrinter.Claim(1000)
                        mPrinter.DeviceEnabled() = True
                        mLineLength = mPrinter.RecLineChars
                        'mLineLength kontroluji, zda je ve vláknu nastaveno, bez lock by běžela metoda na vláknu Print a následně by neprošlo kódem u zavolání této vlastnosti.
                    Catch ex As Exception
                        ' When the device cannot be opened or read, 40 is cached as the width.
                        mLineLength = 40
                    Finally
                        ReleasePrinter()
                    End Try
                End SyncLock
            End If
            Return mLineLength
        End Get
    End Property

    ''' <summary>
    ''' Vytiskne řádek
    ''' </summary>
    Public Sub Print(Text As String) Implements iZnakovaTiskarna.Print
        ' Does nothing when no device was found. Printing runs on another thread, so this call
        ' returns before the job is printed.
        If Not mPrinter Is Nothing Then clsLogError.RunAsLoggedBackgroundThread(Sub() PrintCore(Text, False))
    End Sub
    ''' <summary>
    ''' Vytiskne řádek, pokud v parametru Cut je True tak i nastříhá
    ''' </summary>
    Public Sub Print(Text As String, Cut As Boolean) Implements iZnakovaTiskarna.Print
        If Not mPrinter Is Nothing Then clsLogError.RunAsLoggedBackgroundThread(Sub() PrintCore(Text, Cut))
    End Sub

    ''' <summary>
    ''' Vytiskne a nastříhá řádek
    ''' </summary>
    Public Sub PrintAndCut(Text As String) Implements iZnakovaTiskarna.PrintAndCut
        Print(Text, True)
    End Sub

    ''' <summary>
    ''' Volá se po každém tisku
    ''' </summary>
    Private Sub ReleasePrinter()
        Try
            If mPrinter.DeviceEnabled Then mPrinter.DeviceEnabled = False
            If mPrinter.Claimed Then mPrinter.Release()
            mPrinter.Close()
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Metoda pro pustě volaný, samotný tisk 
    ''' </summary>
    ''' <param name="Text">Text k vytištění</param>
    ''' <param name="Cut">Pokud true, po tisku se provede odříznutí tiskárnou</param>
    Private Sub PrintCore(Text As String, Cut As Boolean)
        SyncLock mPrinterSyncLock
            Try
                ' Tags "#1#" to "#40#" become control characters, so "#27#|bC" becomes ESC &
                ' "|bC". The closing "#" keeps "#1#" from matching inside "#10#".
                For i = 1 To 40 'Pro for..next proto, že ne všechny tiskárny mají definovanou všechny fonty dobře.
                    Text = Text.Replace("#" & i & "#", Chr(i))
                Next
                ' The StartsWith check keeps a resent text from getting a second marker.
                If Testovaci AndAlso Not Text.StartsWith("!!! TESTOVACI TISK !!!") Then
                    Text = "!!! TESTOVACI TISK !!!" & vbCrLf & Text
                End If
                If Not String.IsNullOrEmpty(LogPath) Then
                    ' The log is written before printing, so it keeps diacritics and still gets
                    ' the text if printing fails.
                    My.Computer.FileSystem.WriteAllText(LogPath, Now & vbCrLf & Text & vbCrLf & StrDup(30, "=") & vbCrLf, True)
                End If
                ' The device is opened, claimed with a wait of up to 1000 ms and enabled for each
                ' job, then released, so it is never held between jobs.
                mPrinter.Open()
                mPrinter.Claim(1000)
                mPrinter.DeviceEnabled() = True
                mPrinter.PrintNormal(PrinterStation.Receipt, clsGlobalTools.OdstranDiakritiku(Text))
                If Cut Then mPrinter.PrintNormal(PrinterStation.Receipt, ESC & "|fP") 'Nastříhá tiskárnu
                ReleasePrinter()
            Catch ex As Exception
                clsLogError.LogError(ex)
                ReleasePrinter()
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Pokud není prázdný, všechny tisknuté texty jsou vloženy i do souboru této cesty.
    ''' </summary>
    Public Property LogPath As String
        Get
            Return mLogPath
        End Get
        Set(value As String)
            mLogPath = value
        End Set
    End Property


    ''' <summary>
    ''' Pokud je True, vkládá se na začátek každého tištěného dokladu text 
    ''' </summary>
    Public Property Testovaci As Boolean
        Get
            Return mTestovaci
        End Get
        Set(value As Boolean)
            mTestovaci = value
        End Set
    End Property
End Class
