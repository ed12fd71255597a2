' Stand-in for the Swagger.Net package, which no registry here serves: the two attributes that the controller
' carries, holding what they are given. Nothing here builds a Swagger document.
Imports System.Net

Namespace Global.Swagger.Net.Annotations
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, AllowMultiple:=True)>
    Public Class SwaggerResponseAttribute
        Inherits Attribute

        Public ReadOnly Property StatusCode As HttpStatusCode
        Public ReadOnly Property Description As String

        Public Sub New(statusCode As HttpStatusCode, description As String)
            Me.StatusCode = statusCode
            Me.Description = description
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method)>
    Public Class SwaggerProducesAttribute
        Inherits Attribute

        Public ReadOnly Property ContentTypes As String()

        Public Sub New(ParamArray contentTypes As String())
            Me.ContentTypes = contentTypes
        End Sub
    End Class
End Namespace
