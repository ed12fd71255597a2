' Stand-in for the sign-in service that issues the callers' tokens, which this project doesn't have.
' Prints an HS256 token for a user name, signed with JWT_Parameters.json's issuer, audience and secret.
' Usage: mono stubs/SignIn/bin/SignIn.exe USER [MINUTES, default 60] [JWT_Parameters.json, default src/JWT_Parameters.json]
Imports System.IdentityModel.Tokens.Jwt
Imports Microsoft.IdentityModel.Tokens
Imports Newtonsoft.Json.Linq

Public Module Program
    Public Function CreateToken(strUser As String, intMinutes As Integer, strParametersFile As String) As String
        Dim objJson = JObject.Parse(File.ReadAllText(strParametersFile))
        Dim objKey As New SymmetricSecurityKey(Encoding.UTF8.GetBytes(objJson("secretKey").ToString()))
        Dim objToken As New JwtSecurityToken(objJson("issuer").ToString(), objJson("audience").ToString(), {New Claim("user", strUser)},
                                             Nothing, Date.UtcNow.AddMinutes(intMinutes), New SigningCredentials(objKey, SecurityAlgorithms.HmacSha256))
        Return New JwtSecurityTokenHandler().WriteToken(objToken)
    End Function

    Sub Main(args As String())
        Console.WriteLine(CreateToken(args(0), If(args.Length > 1, CInt(args(1)), 60), If(args.Length > 2, args(2), "src/JWT_Parameters.json")))
    End Sub
End Module
