' Holds a mission segment's name, benefit, required flag and enumeration unit. It is built either
' from a name and requirement text or from an XML element whose children may supply the benefit.
Imports System.xml
Public Class MissionSegment
    Public Name As String = String.Empty
    Public Benefit As Integer = 0
    Public IsRequired As Boolean = False
    Public EnumUnit As Integer = -1

    ''' <summary>
    ''' IsRequired is set when req contains the case-sensitive text "required" anywhere.
    ''' </summary>
    Public Sub New(ByVal msname As String, ByVal req As String)
        Name = msname
        If req.Contains("required") Then
            IsRequired = True
        Else
            IsRequired = False
        End If
    End Sub
    Public Sub New(ByRef xmlMission As XmlNode)
        Dim nameAtrr As XmlAttribute = xmlMission.Attributes("name")
        If (nameAtrr Is Nothing) Then
            Name = ""
        Else
            Name = nameAtrr.Value.ToString()
        End If
        ' A missing required attribute means required; any value other than "true", compared
        ' ignoring case, means optional.
        Dim reqAtrr As XmlAttribute = xmlMission.Attributes("required")
        If (reqAtrr Is Nothing) Then
            IsRequired = True
        Else
            If reqAtrr.Value.ToString().Equals("true", StringComparison.OrdinalIgnoreCase) Then
                IsRequired = True
            Else
                IsRequired = False
            End If
        End If
        ' Val reads only leading numbers, so a non-numeric enumunit gives 0, not -1.
        Dim enumAttr As XmlAttribute = xmlMission.Attributes("enumunit")
        If (enumAttr Is Nothing) Then
            EnumUnit = -1
        Else
            EnumUnit = Val(enumAttr.Value.ToString())
        End If

        ' Stops at the first child whose name attribute is benefit, ignoring case. Elements
        ' without a name attribute are passed over, and if no child matches, Benefit stays 0.
        Dim child As xmlNode = xmlMission.FirstChild()
        Do While Not child Is Nothing
            ' Load features elements.
            Dim childAtrr As XmlAttribute = child.Attributes("name")
            If Not childAtrr Is Nothing Then
                If "benefit".Equals(childAtrr.Value.ToString(), StringComparison.OrdinalIgnoreCase) Then
                    Benefit = Val(child.Attributes("value").Value.ToString())
                    Return
                End If
            End If
            child = child.NextSibling()
        Loop

    End Sub


End Class
