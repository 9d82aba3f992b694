''' <summary>
''' Keeps string settings in a dictionary that Load fills from an XML file and Save writes back to
''' the same file. Each List element under the Setting root holds a key followed by a value. Load
''' must run first, because it records the path that Save uses. The default Item property reads and
''' writes entries in between.
''' </summary>
Public Class SettingsStore

    Dim key_value As New Dictionary(Of String, String)

    'ロード
    Public Function Load(ByVal fileName As String) As Boolean
        ' The path is stored before the existence check, so after Load returns False a later Save
        ' still creates the file at that path.
        FName = fileName
        If System.IO.File.Exists(fileName) Then

            Dim xmlDocument1 As System.Xml.XmlDocument = New System.Xml.XmlDocument
            ' With no resolver, the loader does not fetch external DTDs or entities that the file
            ' refers to.
            xmlDocument1.XmlResolver = Nothing
            xmlDocument1.Load(fileName)
            Dim xmlElement1 As System.Xml.XmlElement = xmlDocument1.DocumentElement
            Dim xmlNodeList As System.Xml.XmlNodeList = xmlDocument1.SelectNodes("Setting/List")
            For Each xmlNode As System.Xml.XmlNode In xmlNodeList
                ' Children are read by position, not by tag name, so the first child is taken as
                ' the key and the second as the value.
                Dim key As String = xmlNode.ChildNodes.Item(0).InnerText
                Dim value As String = xmlNode.ChildNodes.Item(1).InnerText
                ' Entries are never cleared; a key repeated in the file or across Loads keeps
                ' the last value read.
                key_value(key) = value
            Next

        Else
            Return False
        End If

        Return True

    End Function


    'セーブ
    Public Sub Save()


        ' An unset String is Nothing, and VB's "=" treats that as equal to "", so Save writes
        ' nothing until Load has been called.
        If FName = "" Then Exit Sub

        Dim xmlDocument_1 As System.Xml.XmlDocument = New System.Xml.XmlDocument

        'XML宣言 
        Dim xmlDeclaration As System.Xml.XmlDeclaration = xmlDocument_1.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        xmlDocument_1.AppendChild(xmlDeclaration)

        'ルート要素 
        Dim xmlElement As System.Xml.XmlElement = xmlDocument_1.CreateElement("Setting")

        Dim element0 As System.Xml.XmlElement

        For Each s_key As String In key_value.Keys

            element0 = xmlDocument_1.CreateElement("List")

            Dim s_value As String = key_value(s_key)

            Dim elementKey As System.Xml.XmlElement = xmlDocument_1.CreateElement("Key")
            elementKey.InnerText = s_key
            Dim elementVal As System.Xml.XmlElement = xmlDocument_1.CreateElement("Value")
            elementVal.InnerText = s_value

            element0.AppendChild(elementKey)
            element0.AppendChild(elementVal)

            xmlElement.AppendChild(element0)


        Next

        xmlDocument_1.AppendChild(xmlElement)

        Try
            ' Only XmlException is swallowed; I/O errors while writing reach the caller.
            xmlDocument_1.Save(FName)
        Catch xe As System.Xml.XmlException
        End Try

    End Sub


    Public Function HasKey(ByVal key As String) As Boolean

        Return key_value.ContainsKey(key)

    End Function

    Dim FName As String

    ''' <summary>
    ''' A missing key reads as "", the same as a stored empty value, so use HasKey when the
    ''' difference matters. Assigning adds the key or overwrites its value.
    ''' </summary>
    Default Public Property Item(ByVal key As String) As String
        Get
            If key_value.ContainsKey(key) Then
                Return key_value(key)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If key_value.ContainsKey(key) Then
                key_value(key) = value
            Else
                key_value.Add(key, value)
            End If
        End Set
    End Property


End Class
