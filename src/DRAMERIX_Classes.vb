Imports System
Imports System.IO
Imports System.Web
Imports System.Text
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

'/// <summary>
'/// Allows connection to DRAMERIX Certificate Server
'/// </summary>
Public Class CertPolicy
	Implements ICertificatePolicy

#Region " Internal Declarations "
	'/// <summary>
	'/// Defines the eCertificateProblem enumeration
	'/// </summary>
	Private Enum eCertificateProblem
		CertNone = 0
		CertEXPIRED = &H800B0101
		CertVALIDITYPERIODNESTING = &H800B0102
		CertROLE = &H800B0103
		CertPATHLENCONST = &H800B0104
		CertCRITICAL = &H800B0105
		CertPURPOSE = &H800B0106
		CertISSUERCHAINING = &H800B0107
		CertMALFORMED = &H800B0108
		CertUNTRUSTEDROOT = &H800B0109
		CertCHAINING = &H800B010A
		CertREVOKED = &H800B010C
		CertUNTRUSTEDTESTROOT = &H800B010D
		CertREVOCATION_FAILURE = &H800B010E
		CertCN_NO_MATCH = &H800B010F
		CertWRONG_USAGE = &H800B0110
		CertUNTRUSTEDCA = &H800B0112
	End Enum
#End Region
#Region " Public Methods "
	'/// <summary>
	'/// Checks the validation of the certificate against the url
	'/// </summary>
	'/// <param name="srvPoint">The service point</param>
	'/// <param name="certificate">The certificate</param>
	'/// <param name="request">The request</param>
	'/// <param name="certificateProblem">The certificate problem</param>
	'/// <returns></returns>
	Public Function CheckValidationResult(ByVal srvPoint As ServicePoint, ByVal certificate As X509Certificate, ByVal request As WebRequest, ByVal certificateProblem As System.Int32) As Boolean Implements ICertificatePolicy.CheckValidationResult
		Dim m_Problem As eCertificateProblem = CType(certificateProblem, eCertificateProblem)

		Select Case m_Problem
			Case eCertificateProblem.CertUNTRUSTEDROOT
				'// Self-signed certs return CERT_E_UNTRUSTEDROOT
				Return False
			Case eCertificateProblem.CertCN_NO_MATCH
				'// Common Name does not match actual (read up on this if you don't understand what this means when you make your cert)
				Return False
			Case eCertificateProblem.CertNone
				Return True
			Case eCertificateProblem.CertEXPIRED
				Return False
		End Select

		Return False
	End Function
#End Region
End Class

#Region ".NET Connector"
'/// <summary>
'/// This class allows creation of a client --> server connection, using Certificate selection for secure communicaitons
'/// </summary>
'/// <remarks>
'/// Example to implement: 
'/// <p>Dim Conn As New Conector()</p>
'/// <p>Dim sVariableHere as String = Conn.GetWebData("https://your.WebSitehere.com/misc/YourPageHere?" & String.Empty)</p>
'/// </remarks>
Public Class Conector
	Public Shared Function GetEncodingFromCT(ByVal ContentType As String) As String
		On Error Resume Next
		'// without a charset parameter the text is read as UTF-8
		GetEncodingFromCT = "utf-8"
		GetEncodingFromCT = Split(ContentType, "charset=", 2, CompareMethod.Text)(1).Trim(ControlChars.Quote)
	End Function
	Public Function GetWebData(ByVal URL As String) As String

		System.Net.ServicePointManager.CertificatePolicy = New CertPolicy()

		Dim req As HttpWebRequest = DirectCast(WebRequest.Create(URL), HttpWebRequest)
		'// a gzip or deflate body is unpacked, and its Content-Encoding cleared, so the charset is read
		req.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
		Dim rsp As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
		Try
			Dim Encoding As String = rsp.ContentEncoding
			Dim sr As StreamReader
			If Len(Encoding) = 0 Then
				Encoding = GetEncodingFromCT(rsp.ContentType)
			End If
			sr = New StreamReader(rsp.GetResponseStream(), System.Text.Encoding.GetEncoding(Encoding))
			Dim res As String = sr.ReadToEnd()
			sr.Close()
			Return res
		Finally
			rsp.Close()
		End Try
	End Function

End Class
#End Region

Public Class HttpPOST
	
	#Region " Private Declarations "
	Private m_SafeChar() As Boolean = New Boolean(255) {} 'Used for URLEncoding
	Private boolSafeCharSet As Boolean
	#End Region
	
	#Region " Public Methods "
    Public Function SendPOST(ByVal URL As String, ByVal post As String) As String
        Dim bytes() As Byte
        Dim response As String
        Dim req As HttpWebRequest
        Dim res As HttpWebResponse
        Dim enc As UTF8Encoding
        Dim stream As Stream
        Dim reader As StreamReader

        System.Net.ServicePointManager.CertificatePolicy = New CertPolicy()
        req = DirectCast(WebRequest.Create(URL), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "application/x-www-form-urlencoded"
        enc = New UTF8Encoding
        bytes = enc.GetBytes(post)
        req.ContentLength = bytes.Length
        stream = req.GetRequestStream
        Try
            stream.Write(bytes, 0, bytes.Length)
        Finally
            stream.Close()
        End Try
        res = DirectCast(req.GetResponse(), HttpWebResponse)

        Try
            reader = New StreamReader(res.GetResponseStream, Encoding.UTF8)
            response = reader.ReadToEnd
            reader.Close()
        Finally
            res.Close()
        End Try
        SendPOST = response
    End Function
#End Region
	
	#Region " Internal Functions "
    Private Function URLEncode(ByVal txt As String) As String
        '/*********************************************************
        ' * Purpose: Takes the variables passed and encodes them 
        ' *			in a manner suitable for POSTing.
        ' *
        ' * Inputs:  txt - A "normal" string.  
        ' *
        ' * Returns: An encoded version of the string.  For
        ' *				example spaces become +'s.
        ' *
        ' * Date: 01/22/2000
        ' *********************************************************/
        SetSafeChars()

        Dim i As Int32
        Dim strChar As String
        Dim iChar As Int32
        Dim results As String = ""

        For i = 1 To Len(txt)
            strChar = Mid(txt, i, 1)
            iChar = Asc(strChar)
            If iChar = 32 Then
                results &= "+"
            ElseIf m_SafeChar(iChar) Then
                results &= strChar
            Else
                Dim hexEncode As String = "0" & Hex(iChar)
                results = results & "%" & hexEncode.Substring(hexEncode.Length - 2, 2)
            End If
        Next
        URLEncode = results
    End Function
    Private Sub SetSafeChars()
        '/*********************************************************
        ' * Purpose: Sets up an array for easy checking to see
        ' *          what character ASCIIs are always "safe" to
        ' *          be passed in a GET line as variables.
        ' *
        ' * Inputs:  m_SafeChar() - Private array of booleans set
        ' *          to True or False depending on the safeness 
        ' *          of the value.  (Array location = ASCII)
        ' *
        ' * Notes:   The boolSafeCharSet variable prevents the
        '*         setup from being performed more than once.
        ' *
        ' * Date: 01/22/2002
        ' *********************************************************/
        If boolSafeCharSet = True Then Exit Sub
        boolSafeCharSet = True

        Dim intLoop As Integer

        For intLoop = 0 To 47
            m_SafeChar(intLoop) = False
        Next

        ' 0-9
        For intLoop = 48 To 57
            m_SafeChar(intLoop) = True
        Next

        For intLoop = 58 To 64
            m_SafeChar(intLoop) = False
        Next

        ' A-Z
        For intLoop = 65 To 90
            m_SafeChar(intLoop) = True
        Next

        For intLoop = 91 To 96
            m_SafeChar(intLoop) = False
        Next

        ' a-z
        For intLoop = 97 To 122
            m_SafeChar(intLoop) = True
        Next

        For intLoop = 123 To 255
            m_SafeChar(intLoop) = False
        Next
    End Sub
#End Region
End Class
