''' <summary>
''' Encrypts or decrypts a string through a late-bound COM object created by ProgID: "E" calls its
''' encrypt method and "D" its decrypt method, both with enctag. Any other encType returns Nothing,
''' and so does a logged exception.
''' </summary>
Public Class solbeniaBlowFishEncFromLic

    Public Shared Function getBlowFishValue(ByVal encType As String, ByVal encStr As String, Optional ByVal enctag As String = "") As String
        Dim retValue As String

        Try
            Dim objLicApiClass As Object = Nothing
            objLicApiClass = CreateObject("Ray_Subscrib.clsLicence")

            If encType = "E" Then
                retValue = objLicApiClass.EncryptStrToBlowFish(encStr, enctag)
            ElseIf encType = "D" Then
                retValue = objLicApiClass.DecryptBlowFishToString(encStr, enctag)
            End If

            objLicApiClass = Nothing
            Return retValue
        Catch ex As Exception
            writeLog.WriteSetupLog("E", ex.Message, "", "")
        End Try

    End Function

End Class
