' Declares a delegate type, in a partial module, for a function that takes an HTTP response and
' returns a byte array; Option Compare Text makes string comparisons in this file
' case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports iTextSharp.text.pdf.codec
Imports System.IdentityModel.Tokens.Jwt
Imports Newtonsoft.Json.Linq
Imports System.Reflection.Metadata.Ecma335
Imports CrypticWizard.RandomWordGenerator
Imports System.Security.Claims
Imports SocketIOClient
Imports SocketIOClient.Transport
Imports System.Net.WebSockets
Imports System.Runtime.CompilerServices
Imports System.Net.NetworkInformation
Imports System.Xml.Serialization
Imports System.Text.Json
Imports MimeKit
Imports ClosedXML.Excel
Imports System.Drawing.Imaging
Imports System.Net.Http.Headers
Imports eAgentur.Net.BankTools
Imports TXTextControl
Imports mimevel.ericclient.Modules
Imports mimevel.einvoice.Modules


Partial Public Module mdEService
    ''' <summary>
    ''' Any method that takes one HttpResponseMessage and returns Byte() can be assigned to this
    ''' type, through AddressOf or a lambda.
    ''' </summary>
    Public Delegate Function FetchErrorHandler(ByVal httpResponse As System.Net.Http.HttpResponseMessage) As Byte()

End Module
