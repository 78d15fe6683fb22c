Option Strict On
Option Explicit On 

Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Tracks whether the component is usable. A matching key unlocks it permanently. Otherwise a
''' registry date allows use for 30 days.
''' </summary>
Friend Class LicenseManager

#Region "Member Variables"
  Private mblnValidationOn As Boolean
  Private mblnUnlocked As Boolean
  Private mintEnvironmentPassCounter As Integer
  Private mmtxLicenseFileLock As System.Threading.Mutex
  Private mstrRegistryPath As String
  Private Const strCacheLicenseFilename As String = "PR.xml"

#End Region

#Region "Constructors"
  Friend Sub New(ByVal HashAddition As String, ByVal RegistryPath As String)
    MyBase.New()
    mblnValidationOn = True
    mblnUnlocked = False
    mintEnvironmentPassCounter = 0
    mmtxLicenseFileLock = New Threading.Mutex
    mstrRegistryPath = RegistryPath
    LocalizedHash = HashAddition
  End Sub
#End Region

#Region "Private Methods"

#Region "Hash Keys"
  Private LocalizedHash As String
#End Region

  ''' <summary>
  ''' For a trial unlock, every fifth call re-reads the registry date and locks again if the date
  ''' is missing, expired or later than the clock. A key unlock turns validation off, so it is
  ''' never rechecked here.
  ''' </summary>
  Friend Sub PeriodicValidate()
    mmtxLicenseFileLock.WaitOne()
    Try
      If mblnUnlocked AndAlso mblnValidationOn Then
        mintEnvironmentPassCounter += 1
        If mintEnvironmentPassCounter Mod 5 = 0 Then
          ' Resetting keeps the counter from growing without bound.
          mintEnvironmentPassCounter = 0
          Dim objRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey(mstrRegistryPath, False)
          If IsNothing(objRegKey) Then
            mblnValidationOn = True
            mblnUnlocked = False
          Else
            Dim strEnctyptedExpirationDate As String = CStr(objRegKey.GetValue("KEY"))
            If strEnctyptedExpirationDate = "" Then
              mblnValidationOn = True
              mblnUnlocked = False
            Else
              'Expiration is 30 days after install
              If Date.Now > Convert.ToDateTime(Decrypt(strEnctyptedExpirationDate)).AddDays(30) Then
                mblnUnlocked = False
                mblnValidationOn = True
              ElseIf Date.Now < Convert.ToDateTime(Decrypt(strEnctyptedExpirationDate)) Then
                mblnUnlocked = False
                mblnValidationOn = True
              End If
            End If
          End If
        End If
      End If

    Catch exError As Exception
      ' Any failure, such as a bad date or failed decryption, leaves the component locked.
      mblnUnlocked = False
      mblnValidationOn = True
    Finally
      mmtxLicenseFileLock.ReleaseMutex()
    End Try
  End Sub

  ''' <summary>
  ''' Reads the embedded resource named "&lt;assembly name&gt;.&lt;AssemblyReference&gt;". On any
  ''' failure the error is swallowed and EncryptionKey is left unchanged.
  ''' </summary>
  Private Sub InitializeEncryptionKey(ByRef EncryptionKey As String, ByVal AssemblyReference As String)
    Dim executingAssembly As String

    Try
      executingAssembly = Assembly.GetExecutingAssembly.GetName.Name.ToString
      Dim _XMLStream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(executingAssembly & "." & AssemblyReference)
      Dim _XMLReader As New StreamReader(_XMLStream)
      EncryptionKey = _XMLReader.ReadToEnd
      _XMLReader.Close()
    Catch Error1 As Exception
    End Try
  End Sub

#End Region

#Region "Public Methods"
  Friend ReadOnly Property IsDLLUnlocked() As Boolean
    Get
      Return mblnUnlocked
    End Get
  End Property

  ''' <summary>
  ''' State is reset first, so a rejected key locks a previously unlocked component. A key must
  ''' contain exactly one underscore. The part after it must equal Base64(SHA1(UTF-8 of the first
  ''' part followed by the ASCII-decoded hash addition)). Any other key falls back to the 30-day
  ''' registry trial.
  ''' </summary>
  Friend Function Unlock(ByVal Key As String) As Boolean
    Dim sha As New SHA1CryptoServiceProvider()
    mblnValidationOn = True
    mblnUnlocked = False
    Dim strParts() As String
    Try
      If IsNothing(Key) Then Return False
      Key = Key.Trim
      If Key = "" Then Return False
      strParts = Key.Split("_"c)

      If UBound(strParts) = 1 Then
        Dim strHash As String = Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(strParts(0) & Encoding.ASCII.GetString(Convert.FromBase64String(LocalizedHash)))))
        If strHash = strParts(1) Then
          mblnValidationOn = False
          mblnUnlocked = True
          ' A key match skips the trial check and leaves validation off.
          GoTo ComComponentsAreAllUnlocked
        End If
      End If

      Dim objRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey(mstrRegistryPath, False)
      If Not IsNothing(objRegKey) Then
        Dim strEnctyptedExpirationDate As String = CStr(objRegKey.GetValue("KEY"))
        If strEnctyptedExpirationDate <> "" Then
          'Expiration is 30 days after install
          If Date.Now < Convert.ToDateTime(Decrypt(strEnctyptedExpirationDate)).AddDays(30) Then
            ' A trial unlock keeps validation on so PeriodicValidate keeps rechecking the date.
            mblnUnlocked = True
            mblnValidationOn = True
          End If
        End If
      End If
    Catch Error1 As Exception
      mblnValidationOn = True
      mblnUnlocked = False
    End Try
ComComponentsAreAllUnlocked:
    Return mblnUnlocked
  End Function
#End Region

#Region "Package Registration Code"
  ''' <summary>
  ''' RSA decryption with PKCS#1 v1.5 padding (False means no OAEP), using the key XML embedded as
  ''' PR.xml. The ASCII result is parsed as a date by the callers.
  ''' </summary>
  Private Function Decrypt(ByVal szDecrypt As String) As String
    Dim message As New RSACryptoServiceProvider
    Dim szDecryptKey As String
    InitializeEncryptionKey(szDecryptKey, strCacheLicenseFilename)
    message.FromXmlString(szDecryptKey)

    Dim response As Byte() = message.Decrypt(Convert.FromBase64String(szDecrypt), False)
    Return Encoding.ASCII.GetString(response)
  End Function
#End Region

End Class
