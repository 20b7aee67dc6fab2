' Stand-in for the external encryption system and its tools (prog/bin/*.bat run this program).
' What the real tools ask in dialogs comes from the environment: SEAGULL_USER, SEAGULL_PASSWORD,
' SEAGULL_GROUP, SEAGULL_MODE; a missing answer is a cancel and nothing is written.
' Verbs: install HOME | profile PROG HOME MODE | group PROG HOME | encrypt pki|pbe PROG HOME MODE
'        | decrypt PROG MODE HOME

Module Program
    Private Const Garravo As String = "http://garravo.co.jp/seagull"
    Private Const Vendor As String = "http://vendor.example/seagull"
    Private Const Maker As String = "http://maker.example/seagull"
    Private Const SS As String = "urn:schemas-microsoft-com:office:spreadsheet"
    Private Const ChunkLength As Integer = 1000

    Function Main(ByVal args() As String) As Integer
        Select Case args(0)
            Case "install" : Install(Folder(args(1)))
            Case "profile" : Profile(Folder(args(2)))
            Case "group" : DefineGroup(Folder(args(2)))
            Case "encrypt" : Encrypt(args(1), Folder(args(3)))
            Case "decrypt" : Decrypt(args(2), Folder(args(3)))
            Case Else
                Console.Error.WriteLine("unknown verb " & args(0))
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>A folder as the add-in passes it (backslashes, a trailing one or two), as a path here.</summary>
    Private Function Folder(ByVal arg As String) As String
        Dim p As String = arg.Replace("\"c, "/"c).TrimEnd("/"c)
        Return If(p = "", "/", Path.GetFullPath(p))
    End Function

    Private Function Env(ByVal name As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), Nothing, v)
    End Function

    Private Sub Install(ByVal home As String)
        Dim prog As String = Path.GetDirectoryName(Path.GetDirectoryName(Path.GetFullPath(GetType(Program).Assembly.Location)))
        Directory.CreateDirectory(Path.Combine(home, "tube"))
        Directory.CreateDirectory(Path.Combine(home, "temp"))
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\B-Priberex")
            k.SetValue("SEAGULL_HOME", home)
            k.SetValue("SEAGULL_PROG_1_0", prog)
        End Using
    End Sub

    Private Function NewKey() As String
        Dim key(31) As Byte
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(key)
        End Using
        Return System.Convert.ToBase64String(key)
    End Function

    Private Function Load(ByVal file As String) As XmlDocument
        If Not IO.File.Exists(file) Then Return Nothing
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        doc.Load(file)
        Return doc
    End Function

    Private Function Ns(ByVal doc As XmlDocument) As XmlNamespaceManager
        Dim m As New XmlNamespaceManager(doc.NameTable)
        m.AddNamespace("sgl", Garravo) : m.AddNamespace("v", Vendor) : m.AddNamespace("mk", Maker) : m.AddNamespace("ss", SS)
        Return m
    End Function

    ''' <summary>Profile of SEAGULL_USER (default the login name) with a new key.</summary>
    Private Sub Profile(ByVal home As String)
        Dim user As String = If(Env("SEAGULL_USER"), Environment.UserName)
        Dim doc As New XmlDocument()
        doc.LoadXml("<profile><user/><key/></profile>")
        doc.SelectSingleNode("/profile/user").InnerText = user
        doc.SelectSingleNode("/profile/key").InnerText = NewKey()
        doc.Save(Path.Combine(home, "profile.xml"))
    End Sub

    ''' <summary>SEAGULL_GROUP "name:member1,member2" defines the group with a new key.</summary>
    Private Sub DefineGroup(ByVal home As String)
        Dim spec As String = Env("SEAGULL_GROUP")
        If spec Is Nothing OrElse Not spec.Contains(":") Then Return
        Dim name As String = spec.Substring(0, spec.IndexOf(":"c))
        Dim doc As New XmlDocument()
        doc.LoadXml("<group><name/><key/></group>")
        doc.DocumentElement("name").InnerText = name
        doc.DocumentElement("key").InnerText = NewKey()
        For Each m In spec.Substring(name.Length + 1).Split(","c)
            doc.DocumentElement.AppendChild(doc.CreateElement("member")).InnerText = m.Trim()
        Next
        doc.Save(GroupFile(home, name))
    End Sub

    Private Function GroupFile(ByVal home As String, ByVal name As String) As String
        Return Path.Combine(home, "group_" & name & ".xml")
    End Function

    Private Function ProfileOf(ByVal home As String) As XmlDocument
        Return Load(Path.Combine(home, "profile.xml"))
    End Function

    Private Function PasswordKey(ByVal password As String, ByVal salt() As Byte) As Byte()
        Using kdf As New Rfc2898DeriveBytes(password, salt, 10000)
            Return kdf.GetBytes(32)
        End Using
    End Function

    Private Function Aes(ByVal key() As Byte, ByVal data() As Byte, ByVal encrypt As Boolean) As Byte()
        Using a = System.Security.Cryptography.Aes.Create()
            a.Key = key
            If encrypt Then
                a.GenerateIV()
                Using t = a.CreateEncryptor()
                    Return a.IV.Concat(t.TransformFinalBlock(data, 0, data.Length)).ToArray()
                End Using
            End If
            a.IV = data.Take(16).ToArray()
            Using t = a.CreateDecryptor()
                Return t.TransformFinalBlock(data, 16, data.Length - 16)
            End Using
        End Using
    End Function

    Private Function Add(ByVal parent As XmlNode, ByVal name As String, Optional ByVal text As String = Nothing) As XmlElement
        Dim el As XmlElement = If(TryCast(parent, XmlDocument), parent.OwnerDocument).CreateElement("sgl", name, Garravo)
        If parent.NodeType = XmlNodeType.Document Then el.SetAttribute("xmlns:sgl", Garravo)
        parent.AppendChild(el)
        If text IsNot Nothing Then el.InnerText = text
        Return el
    End Function

    Private Function ColumnLetters(ByVal c As Integer) As String
        Dim s As String = ""
        Do While c > 0
            s = Chr(65 + (c - 1) Mod 26) & s
            c = (c - 1) \ 26
        Loop
        Return s
    End Function

    ''' <summary>"$A$1:$X$n" up to the last used cell of an XML Spreadsheet table.</summary>
    Private Function UsedRange(ByVal book As XmlNode, ByVal m As XmlNamespaceManager) As String
        Dim lastRow As Integer = 1, lastCol As Integer = 1, r As Integer = 0
        For Each row As XmlElement In book.SelectNodes("ss:Worksheet/ss:Table/ss:Row", m)
            r = If(row.HasAttribute("Index", SS), CInt(row.GetAttribute("Index", SS)), r + 1)
            Dim c As Integer = 0
            For Each cell As XmlElement In row.SelectNodes("ss:Cell", m)
                c = If(cell.HasAttribute("Index", SS), CInt(cell.GetAttribute("Index", SS)), c + 1)
                Dim down As Integer = If(cell.HasAttribute("MergeDown", SS), CInt(cell.GetAttribute("MergeDown", SS)), 0)
                If cell.HasAttribute("MergeAcross", SS) Then c += CInt(cell.GetAttribute("MergeAcross", SS))
                lastRow = Math.Max(lastRow, r + down) : lastCol = Math.Max(lastCol, c)
            Next
        Next
        Return "$A$1:$" & ColumnLetters(lastCol) & "$" & lastRow
    End Function

    ''' <summary>Encrypts all areas of tube/seagullProcess.xml, workbook.xml and formula.xml into
    ''' tube/EncData_1.xml (and tube/psgroup.xml for a group).</summary>
    Private Sub Encrypt(ByVal kind As String, ByVal home As String)
        Dim tube As String = Path.Combine(home, "tube")
        Dim process As XmlDocument = Load(Path.Combine(tube, "seagullProcess.xml"))
        Dim books As XmlDocument = Load(Path.Combine(tube, "workbook.xml"))
        Dim formulas As XmlDocument = Load(Path.Combine(tube, "formula.xml"))
        If process Is Nothing OrElse books Is Nothing Then Return
        Dim m As XmlNamespaceManager = Ns(process)

        Dim key() As Byte
        Dim decryptorInfo As New List(Of KeyValuePair(Of String, String))
        Dim group As XmlDocument = Nothing
        If kind = "pbe" Then
            Dim password As String = Env("SEAGULL_PASSWORD")
            If password Is Nothing Then Return
            Dim salt(15) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(salt)
            End Using
            key = PasswordKey(password, salt)
            decryptorInfo.Add(New KeyValuePair(Of String, String)("keyDevice", "PBE"))
            decryptorInfo.Add(New KeyValuePair(Of String, String)("salt", System.Convert.ToBase64String(salt)))
        Else
            Dim groupName As String = Env("SEAGULL_GROUP")
            If groupName IsNot Nothing Then group = Load(GroupFile(home, groupName.Split(":"c)(0)))
            If group IsNot Nothing Then
                key = System.Convert.FromBase64String(group.DocumentElement("key").InnerText)
                decryptorInfo.Add(New KeyValuePair(Of String, String)("keyDevice", "PersonalGroup"))
                decryptorInfo.Add(New KeyValuePair(Of String, String)("group", group.DocumentElement("name").InnerText))
            Else
                Dim prof As XmlDocument = ProfileOf(home)
                If prof Is Nothing Then Return
                key = System.Convert.FromBase64String(prof.DocumentElement("key").InnerText)
                decryptorInfo.Add(New KeyValuePair(Of String, String)("keyDevice", "keystore"))
            End If
        End If

        Dim procs As XmlNodeList = process.SelectNodes("/sgl:seagullMultiProcess/sgl:seagullProcess", m)
        Dim bookNodes As XmlNodeList = books.SelectNodes("/sgl:workbookMulti/ss:Workbook", Ns(books))
        Dim formulaNodes As XmlNodeList = If(formulas Is Nothing, Nothing, formulas.SelectNodes("/v:formulaListMulti/v:formulaList", Ns(formulas)))
        Dim plain As New XmlDocument()
        plain.LoadXml("<areas/>")
        Dim firstTarget As String = Nothing
        For i As Integer = 0 To procs.Count - 1
            Dim info As XmlNode = procs(i).SelectSingleNode("sgl:cryptInfo", m)
            Dim target As String = info.SelectSingleNode("sgl:targetCell", m).InnerText
            If info.SelectSingleNode("sgl:selectMode", m).InnerText = "sheet" Then target = UsedRange(bookNodes(i), Ns(books))
            If firstTarget Is Nothing Then firstTarget = target
            Dim area As XmlElement = plain.CreateElement("area")
            plain.DocumentElement.AppendChild(area)
            area.AppendChild(plain.CreateElement("locateCell")).InnerText = info.SelectSingleNode("sgl:locateCell", m).InnerText
            area.AppendChild(plain.CreateElement("targetCell")).InnerText = target
            area.AppendChild(plain.ImportNode(bookNodes(i), True))
            If formulaNodes IsNot Nothing AndAlso i < formulaNodes.Count Then area.AppendChild(plain.ImportNode(formulaNodes(i), True))
        Next
        Dim cipher As String = System.Convert.ToBase64String(Aes(key, Text.Encoding.UTF8.GetBytes(plain.OuterXml), True))

        Dim outDoc As New XmlDocument()
        outDoc.AppendChild(outDoc.CreateXmlDeclaration("1.0", Nothing, Nothing))
        Dim proc As XmlElement = Add(Add(outDoc, "seagullMultiProcess"), "seagullProcess")
        Dim cryptInfo As XmlNode = proc.AppendChild(outDoc.ImportNode(procs(0).SelectSingleNode("sgl:cryptInfo", m), True))
        cryptInfo.SelectSingleNode("sgl:targetCell", Ns(outDoc)).InnerText = firstTarget
        Add(cryptInfo, "mode", If(Env("SEAGULL_MODE"), "1"))
        Dim decryptor As XmlElement = Add(proc, "decryptor")
        For Each p In decryptorInfo
            Add(decryptor, p.Key, p.Value)
        Next
        Dim rows As New List(Of String)
        For i As Integer = 0 To cipher.Length - 1 Step ChunkLength
            rows.Add(cipher.Substring(i, Math.Min(ChunkLength, cipher.Length - i)))
        Next
        Add(Add(proc, "sheetData"), "encryptTarget").AppendChild(outDoc.ImportNode(ColumnBook(rows, "EncryptedData").DocumentElement, True))
        outDoc.Save(Path.Combine(tube, "EncData_1.xml"))

        If group IsNot Nothing Then
            Dim members As List(Of String) = (From n As XmlNode In group.SelectNodes("/group/member") Select n.InnerText).ToList()
            Dim ps As New XmlDocument()
            Dim root As XmlElement = ps.CreateElement("sgl", "personalGroupSheet", Maker)
            ps.AppendChild(root)
            root.AppendChild(ps.CreateElement("sgl", "groupName", Maker)).InnerText = group.DocumentElement("name").InnerText
            root.AppendChild(ps.CreateElement("sgl", "memberNum", Maker)).InnerText = CStr(members.Count)
            root.AppendChild(ps.ImportNode(ColumnBook(members, "PersonalGroup").DocumentElement, True))
            ps.Save(Path.Combine(tube, "psgroup.xml"))
        End If
    End Sub

    ''' <summary>An XML Spreadsheet workbook with one text cell a row.</summary>
    Private Function ColumnBook(ByVal texts As List(Of String), ByVal sheetName As String) As XmlDocument
        Dim doc As New XmlDocument()
        Dim book As XmlElement = doc.CreateElement("ss", "Workbook", SS)
        doc.AppendChild(book)
        Dim sheet As XmlElement = doc.CreateElement("ss", "Worksheet", SS)
        sheet.SetAttribute("Name", SS, sheetName)
        Dim table As XmlElement = doc.CreateElement("ss", "Table", SS)
        book.AppendChild(sheet).AppendChild(table)
        For Each t In texts
            Dim data As XmlElement = doc.CreateElement("ss", "Data", SS)
            data.SetAttribute("Type", SS, "String")
            data.InnerText = t
            table.AppendChild(doc.CreateElement("ss", "Row", SS)).AppendChild(doc.CreateElement("ss", "Cell", SS)).AppendChild(data)
        Next
        Return doc
    End Function

    ''' <summary>The texts of column A (or F) of a data sheet as the add-in exported it, row by row.</summary>
    Private Function ColumnTexts(ByVal doc As XmlDocument) As List(Of String)
        Return (From d As XmlNode In doc.SelectNodes("/ss:Workbook/ss:Worksheet/ss:Table/ss:Row/ss:Cell[1]", Ns(doc))
                Select If(d.SelectSingleNode("ss:Data", Ns(doc)) Is Nothing, "", d.InnerText)).ToList()
    End Function

    ''' <summary>The key that a data sheet's decryptor names, or Nothing when it can't be had.</summary>
    Private Function KeyFor(ByVal home As String, ByVal decryptor As XmlDocument, ByVal groupFileName As String) As Byte()
        Dim m As XmlNamespaceManager = Ns(decryptor)
        Dim device As XmlNode = decryptor.SelectSingleNode("/sgl:decryptor/sgl:keyDevice", m)
        Dim prof As XmlDocument = ProfileOf(home)
        Select Case If(device Is Nothing, "", device.InnerText)
            Case "PBE"
                Dim password As String = Env("SEAGULL_PASSWORD")
                If password Is Nothing Then Return Nothing
                Return PasswordKey(password, System.Convert.FromBase64String(decryptor.SelectSingleNode("/sgl:decryptor/sgl:salt", m).InnerText))
            Case "keystore"
                If prof Is Nothing Then Return Nothing
                Return System.Convert.FromBase64String(prof.DocumentElement("key").InnerText)
            Case "PersonalGroup"
                Dim ps As XmlDocument = Load(groupFileName)
                If prof Is Nothing OrElse ps Is Nothing Then Return Nothing
                Dim column As List(Of String) = ColumnTexts(ps)
                If column.Count < 3 OrElse column(0) <> "PersonalGroup" Then Return Nothing
                If Not column.Skip(3).Contains(prof.DocumentElement("user").InnerText) Then Return Nothing
                Dim group As XmlDocument = Load(GroupFile(home, column(1)))
                If group Is Nothing Then Return Nothing
                Return System.Convert.FromBase64String(group.DocumentElement("key").InnerText)
        End Select
        Return Nothing
    End Function

    ''' <summary>Decrypts each temp/encrypted_n_time.xml into temp/decrypted_n_time_k.xml, one per
    ''' area; what it can't decrypt (or mode "1" asked of view-only data) writes nothing.</summary>
    Private Sub Decrypt(ByVal mode As String, ByVal home As String)
        Dim temp As String = Path.Combine(home, "temp")
        For Each file In Directory.GetFiles(temp, "encrypted_*.xml")
            Dim suffix As String = Path.GetFileNameWithoutExtension(file).Substring("encrypted_".Length)
            Dim groupFileName As String = Path.Combine(temp, "psgroup_" & suffix & ".xml")
            Try
                Dim column As List(Of String) = ColumnTexts(Load(file))
                Dim info As New XmlDocument() : info.LoadXml(column(1))
                Dim decryptor As New XmlDocument() : decryptor.LoadXml(column(2))
                Dim dataMode As XmlNode = info.SelectSingleNode("/sgl:cryptInfo/sgl:mode", Ns(info))
                If mode = "1" AndAlso dataMode IsNot Nothing AndAlso dataMode.InnerText = "0" Then Continue For
                Dim key() As Byte = KeyFor(home, decryptor, groupFileName)
                If key Is Nothing Then Continue For
                Dim plain As New XmlDocument()
                plain.LoadXml(Text.Encoding.UTF8.GetString(Aes(key, System.Convert.FromBase64String(String.Concat(column.Skip(3))), False)))
                Dim k As Integer = 0
                For Each area As XmlElement In plain.SelectNodes("/areas/area")
                    k += 1
                    Dim outDoc As New XmlDocument()
                    Dim proc As XmlElement = Add(Add(outDoc, "seagullMultiProcess"), "seagullProcess")
                    Dim cryptInfo As XmlElement = Add(proc, "cryptInfo")
                    Add(cryptInfo, "sheetName", column(0))
                    Add(cryptInfo, "locateCell", area("locateCell").InnerText)
                    Add(cryptInfo, "targetCell", area("targetCell").InnerText)
                    Dim target As XmlElement = Add(Add(proc, "sheetData"), "encryptTarget")
                    target.AppendChild(outDoc.ImportNode(area.SelectSingleNode("ss:Workbook", Ns(plain)), True))
                    Dim list As XmlElement = Add(target, "formulaList")
                    For Each unit As XmlNode In area.SelectNodes("v:formulaList/v:formulaUnit", Ns(plain))
                        Dim u As XmlElement = Add(list, "formulaUnit")
                        Add(u, "address", unit.SelectSingleNode("v:address", Ns(plain)).InnerText)
                        Add(u, "formula", unit.SelectSingleNode("v:formula", Ns(plain)).InnerText)
                    Next
                    outDoc.Save(Path.Combine(temp, "decrypted_" & suffix & "_" & k & ".xml"))
                Next
            Catch ex As CryptographicException
            Catch ex As XmlException
            Finally
                IO.File.Delete(file)
                If IO.File.Exists(groupFileName) Then IO.File.Delete(groupFileName)
            End Try
        Next
    End Sub
End Module
