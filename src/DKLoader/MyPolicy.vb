' Certificate policy for web requests that accepts a server certificate only when the reported
' problem code is zero, meaning no problem was found.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net


Public Class MyPolicy
    Implements System.Net.ICertificatePolicy

    Public Function CheckValidationResult(ByVal srvPoint As System.Net.ServicePoint, _
    ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, _
    ByVal request As System.Net.WebRequest, ByVal certificateProblem As Integer) As Boolean _
    Implements System.Net.ICertificatePolicy.CheckValidationResult

        Return certificateProblem = 0
    End Function

End Class
