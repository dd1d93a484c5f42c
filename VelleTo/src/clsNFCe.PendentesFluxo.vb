' Extends the partial clsNFCe class with a private routine that receives a file, two XML
' documents, a form object and an emission date and time, and creates a ClsDAL instance.
Imports System
Imports LinearEstruturaXML.Modulo
Imports System.Math
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports CydeRo.Entities
Imports CyteDor
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices.Marshal
Imports System.CodeDom.Compiler
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Serialization
Imports CIDPrinter
Imports QRCoder
Imports System.Security
Imports System.Security.Cryptography.Xml
Imports CyteDor.clsCertificados
Imports LinearEstruturaXML.Modulo.clsAssinaDigital
Imports System.Net.ServicePointManager
Imports System.Net.Security
Imports System.Web

Partial Public Class clsNFCe

    ''' <summary>
    ''' The emission time arrives as a String, separate from the Date in dtEmiss.
    ''' </summary>
    Private Sub ResolverPendentes_Fluxo(oFileInfo As FileInfo, xmlDoc As XmlDocument, xmlDocPend As XmlDocument, FrmCont As Object, dtEmiss As Date, horaemiss As String)

        ' Each call builds its own ClsDAL, whose scope ends when the routine returns.
        Dim oDAL As New ClsDAL

    End Sub

End Class
