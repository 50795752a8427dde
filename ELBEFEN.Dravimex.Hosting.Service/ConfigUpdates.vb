' Turns off publisher evidence generation in the machine configuration file, and in the matching
' file under the other Framework folder when that file exists. The public entry point first
' patches the path the machine configuration reports. It then swaps a Framework segment for
' Framework64, or the reverse, and patches that path too. Patching adds any missing runtime
' element, generatePublisherEvidence element or enabled attribute, sets enabled to false, and
' rewrites the file only if something changed. The background variant queues the same work on the
' thread pool.
Imports System.Configuration
Imports System.Xml
Imports System.IO
Imports System.Threading

Public Module ConfigUpdates
    Public Sub DisableGeneratePublisherEvidenceCheckBackground()
        ThreadPool.QueueUserWorkItem(AddressOf DisableGeneratePublisherEvidenceCheck)
    End Sub
    ''' <summary>
    ''' Matches the WaitCallback signature. The state argument is unused, and any exception, such as
    ''' a denied write, is dropped, so the caller never learns the outcome.
    ''' </summary>
    Private Sub DisableGeneratePublisherEvidenceCheck(ByVal state As Object)
        Try
            DisableGeneratePublisherEvidenceCheck()
        Catch
        End Try
    End Sub
    Public Sub DisableGeneratePublisherEvidenceCheck()
        Dim fx As Configuration = ConfigurationManager.OpenMachineConfiguration
        Dim filePath As String = fx.FilePath
        SetGPESetting(filePath)

        ' Example: a path with \Framework\ gets \Framework64\ in its place, and a Framework64 path
        ' maps back the other way. A path with neither stays equal and is skipped.
        Dim altFilePath As String = Replace(filePath, "\Framework\", "\Framework64\")
        If altFilePath = filePath Then
            altFilePath = Replace(filePath, "\Framework64\", "\Framework\")
        End If
        If altFilePath <> filePath AndAlso File.Exists(altFilePath) Then
            SetGPESetting(altFilePath)
        End If
    End Sub
    Private Sub SetGPESetting(ByVal configFilePath As String)
        Dim haschanged As Boolean = False
        Dim config As New XmlDocument
        ' Stops Load from resolving external references such as a DTD while reading the file.
        config.XmlResolver = Nothing
        config.Load(configFilePath)
        Dim element As XmlElement = TryCast(config.DocumentElement.SelectSingleNode("runtime"), XmlElement)
        If element Is Nothing Then
            element = config.CreateElement("runtime")
            element = TryCast(config.DocumentElement.AppendChild(element), XmlElement)
            haschanged = True
        End If
        Dim elem As XmlElement = TryCast(element.SelectSingleNode("generatePublisherEvidence"), XmlElement)
        If elem Is Nothing Then
            elem = config.CreateElement("generatePublisherEvidence")
            elem = TryCast(element.AppendChild(elem), XmlElement)
            haschanged = True
        End If
        Dim att As XmlAttribute = elem.GetAttributeNode("enabled")
        If att Is Nothing Then
            att = config.CreateAttribute("enabled")
            att = elem.Attributes.Append(att)
            haschanged = True
        End If
        If att.InnerText <> "false" Then
            att.InnerText = "false"
            haschanged = True
        End If
        ' When the value already reads false and all nodes exist, nothing is written, so repeat
        ' runs leave the file untouched.
        If haschanged Then
            Using writer As New XmlTextWriter(configFilePath, System.Text.Encoding.UTF8)
                writer.Formatting = Formatting.Indented
                writer.Indentation = 2
                config.WriteContentTo(writer)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Replaces only the first case-insensitive match. For a\Framework\b, i is 1, giving a +
    ''' \Framework64\ + b.
    ''' </summary>
    Private Function Replace(ByVal value As String, ByVal find As String, ByVal replacement As String) As String
        Dim i As Int32 = value.IndexOf(find, StringComparison.OrdinalIgnoreCase)
        If i = -1 Then
            Return value
        End If
        Return SubString(value, 0, i) & replacement & SubString(value, i + find.Length)
    End Function
    Private Function SubString(ByVal value As String, ByVal start As Int32) As String
        If start >= value.Length Then
            Return String.Empty
        End If
        Return value.Substring(start)
    End Function
    ''' <summary>
    ''' A zero length or an out-of-range start yields an empty string, so a match at index 0 gives
    ''' an empty prefix.
    ''' </summary>
    Private Function SubString(ByVal value As String, ByVal start As Int32, ByVal length As Int32) As String
        If length <= 0 Then
            Return String.Empty
        End If
        If start >= value.Length Then
            Return String.Empty
        End If
        Return value.Substring(start, length)
    End Function
End Module
