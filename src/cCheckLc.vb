' Checks whether the application's licence file matches the machine it runs on. Check reads
' pactiv.lic from the application's physical path, decrypts it with the fields below, and splits
' it into bracket-delimited parts. It then builds a fingerprint from the C: volume serial number,
' the first IP-enabled network adapter's MAC address, a buffer capacity and a registry value
' chosen by the licence's second part. The fingerprint is encrypted with Encriptar001 and compared
' with the licence's first part. GetVolumeInformation is a native call used only by Check.
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Management
Imports _Comunes
Imports _UtilCr.cUtilCr


Public Class cCheckLc
#Region "Informaciones Sensible relativas a versión"

    ''' <summary>
    ''' P1, P2 and P3 are concatenated into the key argument of Decrypt, and P2 and P3 are also
    ''' passed on their own.
    ''' </summary>
    Private P1 As String = "D9255A5C-8EAE-4E6A-AE51-4D127D303FDD"
    Private P2 As String = "0B17067B-07B0-4260-A208-F8438F55594C"
    Private P3 As String = "5FC226A5592C44F1"

#End Region


#Region "Comprobación path licencia de aplicación"
    Public Function Check(ByRef aCom As _Apunte.cComunArea, ByRef aPag As System.Web.UI.Page) As Boolean

        'Crear objeto licencia
        Dim MiLic As New IO.FileInfo(aPag.Request.PhysicalApplicationPath & "pactiv.lic")

        ' A missing licence file fails the check without an exception.
        If Not MiLic.Exists Then Return False

        Dim ContenidoEncriptadoValidacion As String

        Dim sr As StreamReader = File.OpenText(MiLic.FullName)
        ContenidoEncriptadoValidacion = sr.ReadToEnd
        sr.Close()

        Dim ContenidoABNECIOJSONValidacion As String
        ' Decrypt comes from the imported _UtilCr.cUtilCr module. The number 256 is cast to that
        ' module's KeysizeValue type.
        ContenidoABNECIOJSONValidacion = Decrypt(ContenidoEncriptadoValidacion, P1 & P2 & P3, P2, 2, P3, CType(256, _UtilCr.cUtilCr.KeysizeValue))

        ' Doubled brackets are literal brackets. They are swapped for placeholders before single
        ' "[" openers are removed and the text is split on "]". Example: "[ab[[c]]][x][y]" becomes
        ' "ab***^***c***¨***]x]y]", which splits into "ab***^***c***¨***", "x", "y" and "", and
        ' the first part is restored to "ab[c]".
        ContenidoABNECIOJSONValidacion = ContenidoABNECIOJSONValidacion.Replace("[[", "***^***")
        ContenidoABNECIOJSONValidacion = ContenidoABNECIOJSONValidacion.Replace("]]", "***¨***")
        ContenidoABNECIOJSONValidacion = ContenidoABNECIOJSONValidacion.Replace("[", "")

        Dim PartesContenido() As String
        PartesContenido = ContenidoABNECIOJSONValidacion.Split("]")

        ' At least three parts are needed for the key, area and group fields below; a trailing
        ' empty part from the last "]" also counts toward the length.
        If PartesContenido.Length < 3 Then

            Return False

        End If


        Dim CLVE As String
        Dim AREA As String
        Dim GRUPO As String

        ' Placeholders are turned back into literal brackets for each field.
        CLVE = PartesContenido(0).Replace("***^***", "[").Replace("***¨***", "]")
        AREA = PartesContenido(1).Replace("***^***", "[").Replace("***¨***", "]")
        GRUPO = PartesContenido(2).Replace("***^***", "[").Replace("***¨***", "]")

        Dim VolumeSerialNumber As UInt32 = 0
        Dim MaximumComponentLength As UInt32 = 0
        Dim lpVolumeNameBuffer As New System.Text.StringBuilder(256)
        Dim lpFileSystemNameBuffer As New System.Text.StringBuilder(256)
        Dim FileSystemFlags As UInt32 = 0

        Dim volume As String = "C:\\"

        Dim ReturnCode As Long = GetVolumeInformation(volume, lpVolumeNameBuffer, lpVolumeNameBuffer.Capacity,
                                      VolumeSerialNumber, MaximumComponentLength, FileSystemFlags,
                                      lpFileSystemNameBuffer, lpFileSystemNameBuffer.Capacity)

        Dim VOLUMENID As String

        ' The unsigned serial number is converted implicitly to its decimal text.
        VOLUMENID = VolumeSerialNumber

        Dim LONGMAXIMOVOLUMEN As String

        ' This is the StringBuilder capacity (256 as created), not the length of the volume name
        ' the API returns.
        LONGMAXIMOVOLUMEN = lpVolumeNameBuffer.Capacity.ToString

        Dim nicClass As New Management.ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim nicCollection As Management.ManagementObjectCollection = nicClass.GetInstances

        Dim macAddress As String = ""
        ' Only the first adapter with IPEnabled true is used. Every management object is disposed,
        ' including those skipped.
        For Each nic As Management.ManagementObject In nicCollection
            If macAddress = String.Empty AndAlso CBool(nic("IPEnabled")) Then
                macAddress = nic("MacAddress").ToString()
            End If
            nic.Dispose()
        Next

        ' Colons are removed, so "AA:BB:CC" becomes "AABBCC".
        macAddress = macAddress.Replace(":", "")

        Dim VersionKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Solsaro\instances", False)

        ' A missing registry key under HKEY_LOCAL_MACHINE fails the check.
        If VersionKey Is Nothing Then Return False

        Dim GrupoID As String

        ' The licence's second part selects the value name that is read from the registry key.
        GrupoID = VersionKey.GetValue(AREA)

        Dim MensajeParaElCheck As String

        ' Uses the same bracket escaping that the decoder undoes, so each value is wrapped as
        ' "[value]", for example "[123]" for a serial of 123.
        MensajeParaElCheck = "[" & VOLUMENID.Replace("[", "[[").Replace("]", "]]") & "]" _
        & "[" & macAddress.Replace("[", "[[").Replace("]", "]]") & "]" _
        & "[" & LONGMAXIMOVOLUMEN.Replace("[", "[[").Replace("]", "]]") & "]" _
        & "[" & GrupoID.Replace("[", "[[").Replace("]", "]]") & "]"


        MensajeParaElCheck = Encriptar001(MensajeParaElCheck)

        ' Passes only if the encrypted fingerprint equals the licence's first part exactly, as a
        ' case-sensitive string comparison.
        If Not CLVE = MensajeParaElCheck Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Encrypts the UTF-16 bytes of Mensaje with DES and returns the result as Base64. The key and
    ''' IV strings are each four characters, which gives the 8 bytes DES requires under
    ''' UnicodeEncoding.
    ''' </summary>
    Protected Shared Function Encriptar001(ByVal Mensaje As String) As String

        Dim UE As New System.Text.UnicodeEncoding()
        Dim byteData() As Byte
        Dim byteKey() As Byte
        Dim byteIV() As Byte
        Dim caErrores() As Char

        ' Traducir los datos a una matriz de bytes.
        byteData = UE.GetBytes(Mensaje)

        ' Clave para el algoritmo.
        byteKey = UE.GetBytes("CLVE")

        ' Vector de inicialización para el algoritmo.
        byteIV = UE.GetBytes("INIC")

        ' Crear un objeto DESCryptoServiceProvider.
        Dim TDES As New DESCryptoServiceProvider

        ' Crear un objeto de memoria para almacenar los datos.
        Dim objMStream As New MemoryStream()

        ' Crear un objeto CryptoStream para cifrar los datos.

        Dim objCStream As New CryptoStream(objMStream, TDES.CreateEncryptor(byteKey, byteIV), CryptoStreamMode.Write)

        ' Escribir los datos en la secuencia de memoria.
        objCStream.Write(byteData, 0, byteData.Length)

        ' Convertir la matriz de bytes en una cadena.
        Dim byteEFichero() As Byte
        ' ToArray returns whatever bytes the CryptoStream has written to the memory stream so far.
        byteEFichero = objMStream.ToArray()

        Dim sDocumentoEncriptado As String

        sDocumentoEncriptado = System.Convert.ToBase64String(byteEFichero)

        ReDim caErrores(byteEFichero.Length)
        sDocumentoEncriptado = System.Convert.ToBase64String(byteEFichero)

        Encriptar001 = sDocumentoEncriptado

    End Function

#End Region


#Region "(2018) Verificación Fichero Licencia y check Registro"

    Public Function CheckLc(ByRef aCom As _Apunte.cComunArea, ByRef Mensaje As String) As Boolean

        Return False
    End Function

    ''' <summary>
    ''' Native declaration used by Check. The serial number, maximum component length and flags come
    ''' back through the ByRef arguments, and the names are written into the StringBuilders.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32.dll" Alias "GetVolumeInformation" (
    ByVal PathName As String,
    ByVal VolumeNameBuffer As System.Text.StringBuilder,
    ByVal VolumeNameSize As UInt32,
    ByRef VolumeSerialNumber As UInt32,
    ByRef MaximumComponentLength As UInt32,
    ByRef FileSystemFlags As UInt32,
    ByVal FileSystemNameBuffer As System.Text.StringBuilder,
    ByVal FileSystemNameSize As UInt32
) As Long

#End Region

End Class
