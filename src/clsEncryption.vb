Imports Microsoft.VisualBasic.DateAndTime
Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text


Public Class clsEncryption
#Region "Declarations"
    Private intPercent As Integer = 0
    Private lngSpeedbps As Long
    ''' <summary>
    ''' Every encrypt and decrypt method uses this one algorithm instance, so data encrypted here
    ''' can be decrypted by any instance with the same key, IV and key type.
    ''' </summary>
    Private sa As SymmetricAlgorithm
#End Region
#Region "Sub New and Other overloads"
    ''' <summary>
    ''' Field initialisers run before this body, so SelectedKeyType is still TripleDES here;
    ''' changing SelectedKeyType afterwards does not replace sa.
    ''' </summary>
    Public Sub New()
        'simple example: esay embedded key :-)
        '(recommended: store in settings file and encrypt that...)
        sa = SymmetricAlgorithm.Create(SelectedKeyType.ToString)
        ' The decoded key and IV must have sizes the chosen algorithm accepts, or these
        ' assignments throw.
        sa.Key = Convert.FromBase64String(myb64KEY)
        sa.IV = Convert.FromBase64String(myb64IV)
    End Sub
#End Region
#Region "Private functions....."
    ''' <summary>
    ''' Callers pass only elapsed times above one second; for example, 3,000,000 bytes over
    ''' 15,000,000 ticks (1.5 s) gives 2,000,000 bytes per second.
    ''' </summary>
    Private Function CalcBps(ByVal TimeElapsed As Long, ByVal StartSize As Long, ByVal EndSize As Long) As Long
        Dim lngBps As Long
        lngBps = CLng(((EndSize - StartSize) / (TimeElapsed / TimeSpan.TicksPerSecond)))
        lngSpeedbps = lngBps
        Return lngBps
    End Function
#End Region
#Region "Key Propertys"
    Private myb64IV As String = "<BASE64_IV>"
    Private myb64KEY As String = "<BASE64_KEY>"
    ''' <summary>
    ''' Only the member names matter, because Sub New passes the name to SymmetricAlgorithm.Create,
    ''' not the number.
    ''' </summary>
    Public Enum KeyType
        DES = 1
        RC2 = 2
        Rijndael = 3
        TripleDES = 0
    End Enum
    Public SelectedKeyType As KeyType = KeyType.TripleDES
#End Region


#Region "Encrypt funktions"
    ''' <summary>
    ''' The output file is created or truncated, and both files are closed in Finally even when the
    ''' error is rethrown.
    ''' </summary>
    Public Sub EncryptFile(ByVal FileInPath As String, ByVal FileOutPath As String)
        Dim fsIn As FileStream = Nothing
        Dim fsOut As FileStream = Nothing
        Try
            fsIn = New FileStream(FileInPath, FileMode.Open, FileAccess.Read)
            fsOut = New FileStream(FileOutPath, FileMode.Create, FileAccess.Write)
            EncryptStream(fsIn, fsOut)
        Catch ex As Exception
            Throw ex
        Finally
            If Not fsIn Is Nothing Then fsIn.Close()
            fsIn = Nothing
            If Not fsOut Is Nothing Then fsOut.Close()
            fsOut = Nothing
        End Try
    End Sub
    Public Sub EncryptStream(ByVal fsIn As Stream, ByRef fsOut As Stream)
        Dim lastpercent As Integer = 0
        Dim iBytesRead As Integer = 0
        Dim lastDone As Long = 0
        Dim LastTime As Long = 0
        Dim tickDelta As Long = 0
        Dim icTransf As ICryptoTransform = sa.CreateEncryptor
        ' csOut is never closed, since that would also close fsOut; FlushFinalBlock alone writes
        ' the padded last block and leaves fsOut open for the caller.
        Dim csOut As New CryptoStream(fsOut, icTransf, CryptoStreamMode.Write)

        ' An upper bound of 2^11 gives a 2049-byte buffer.
        Dim inBytes(2 ^ 11) As Byte
        fsIn.Position = 0
        iBytesRead = fsIn.Read(inBytes, 0, inBytes.Length)
        LastTime = Now.Ticks
        While iBytesRead > 0
            csOut.Write(inBytes, 0, iBytesRead)
            tickDelta = Now.Ticks - LastTime
            If tickDelta > TimeSpan.TicksPerSecond Then
                CalcBps(tickDelta, lastDone, fsIn.Position)
                lastDone = fsIn.Position
                LastTime = Now.Ticks
            End If
            ' Progress is input position over input length, so 1024 of 4096 bytes gives 25; this
            ' needs an fsIn that is seekable and has a known Length.
            intPercent = Math.Round(fsIn.Position / fsIn.Length * 100, 0)
            If lastpercent <> intPercent Then
                lastpercent = intPercent
            End If
            iBytesRead = fsIn.Read(inBytes, 0, inBytes.Length)
        End While
        csOut.FlushFinalBlock()
        ' Both streams are rewound so the caller can read the result at once, which needs seekable
        ' streams.
        fsOut.Position = 0
        fsIn.Position = 0
        csOut = Nothing
    End Sub
    Public Function EncryptString(ByVal Data As String) As String
        ' Encoding.Default depends on the machine's code page, so the same text can give different
        ' ciphertext on another machine.
        Dim Buffer As Byte() = Encoding.Default.GetBytes(Data)
        Dim Encryptor As ICryptoTransform = sa.CreateEncryptor()
        Return Convert.ToBase64String(Encryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
    End Function
#End Region
#Region "Decrypt funktions"
    Public Sub DecryptFile(ByVal FileInPath As String, ByVal FileOutPath As String)
        Dim fsIn As FileStream = Nothing
        Dim fsOut As FileStream = Nothing
        Try
            fsIn = New FileStream(FileInPath, FileMode.Open, FileAccess.Read)
            fsOut = New FileStream(FileOutPath, FileMode.Create, FileAccess.Write)
            DecryptStream(fsIn, fsOut)
        Catch ex As Exception
            Throw ex
        Finally
            If Not fsIn Is Nothing Then fsIn.Close()
            fsIn = Nothing
            If Not fsOut Is Nothing Then fsOut.Close()
            fsOut = Nothing
        End Try


    End Sub
    ''' <summary>
    ''' Decryption happens while reading: csIn pulls ciphertext from fsIn and writes plaintext to
    ''' fsOut, and a wrong key or damaged data shows up as an exception from csIn.Read.
    ''' </summary>
    Public Sub DecryptStream(ByVal fsIn As Stream, ByRef fsOut As Stream)
        Dim lastpercent As Integer = 0
        Dim iBytesRead As Integer = 0
        Dim lastDone As Long = 0
        Dim LastTime As Long = 0
        Dim tickDelta As Long = 0
        Dim icTransf As ICryptoTransform = sa.CreateDecryptor
        Dim inBytes(2 ^ 11) As Byte
        Dim csIn As New CryptoStream(fsIn, icTransf, CryptoStreamMode.Read)
        ' Rewinding fsIn before the first read decrypts the whole input, whatever position the
        ' caller left it at.
        fsIn.Position = 0
        iBytesRead = csIn.Read(inBytes, 0, inBytes.Length)
        LastTime = Now.Ticks
        While iBytesRead > 0
            fsOut.Write(inBytes, 0, iBytesRead)
            tickDelta = Now.Ticks - LastTime
            If tickDelta > TimeSpan.TicksPerSecond Then
                CalcBps(tickDelta, lastDone, fsIn.Position)
                lastDone = fsIn.Position
                LastTime = Now.Ticks
            End If
            ' Here the percentage tracks ciphertext consumed by csIn, which may read ahead of what
            ' has been written to fsOut.
            intPercent = Math.Round(fsIn.Position / fsIn.Length * 100, 0)
            If lastpercent <> intPercent Then
                lastpercent = intPercent
            End If
            iBytesRead = csIn.Read(inBytes, 0, inBytes.Length)
        End While
        ' GetIntegrationVersion relies on this rewind of fsOut before it passes the stream to
        ' DataSet.ReadXml.
        fsOut.Position = 0
        fsIn.Position = 0
        csIn = Nothing
    End Sub
#End Region
#Region "Propertys"
    ''' <summary>
    ''' Holds the last value written by a stream loop until the next call or an explicit set.
    ''' </summary>
    Public Property Percent() As Integer
        Get
            Return intPercent
        End Get
        Set(ByVal Value As Integer)
            intPercent = Value
        End Set
    End Property
    Public Property Speedbps() As Long
        Get
            Return lngSpeedbps
        End Get
        Set(ByVal Value As Long)
            lngSpeedbps = Value
        End Set
    End Property
#End Region
#Region "events"
    Public Event PercentChanged(ByVal Encryptor As clsEncryption)
#End Region
End Class
