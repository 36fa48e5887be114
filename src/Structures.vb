''' <summary>
''' Holds the plain data types the program passes around; most are filled field by field, but a few
''' constructors derive values from their inputs. Agent constructors turn a semicolon-separated
''' rights string into an integer list through Common.ParseStringToListOfInt. They also parse a
''' translation-rights string into per-language read, write and delete entries, and do this only for
''' agent types above Agent. UploadFile reduces a path to its bare file name and matches the file's
''' extension against its enum names to set the file type. The types share no state.
''' </summary>
Public Class Structures

    Class Agent
        Public Property GUID As String
        Public Property IsActive As Boolean
        Public Property AgentType As Enums.AgentType
        Public Property AgentLevel As Enums.AgentLevel
        Public Property Name As String
        Public Property Rights As String 'all rights separated with ";"
        ''' <summary>
        ''' Created empty at declaration, so it is never Nothing; it stays empty for agent types at
        ''' or below Agent, because only higher types are parsed.
        ''' </summary>
        Public Property RightsList As New List(Of Integer) 'all rights as list of integers
        Public Property Schemes As ArrayList 'all schemes
        Public Property Firstname As String
        Public Property Lastname As String
        Public Property Email As String
        Public Property LastLogin As Date
        Public Property CustomerReferer As String
        Public Property CustomerNumber As Integer
        Public Property CustomerCompany As String
        Public Property CustomerLanguage As Enums.Language

        Public Property TranslationsRights As New List(Of TranslationsRight)

        ''' <summary>
        ''' One entry grants read, write and delete for one language; an entry with IsKey True and
        ''' LanguageCode 0 is the "key" entry rather than a real language.
        ''' </summary>
        Class TranslationsRight
            Public Property LanguageCode As Enums.Language
            Public Property IsKey As Boolean
            Public Property Read As Boolean
            Public Property Write As Boolean
            Public Property Delete As Boolean
        End Class

        ''' <summary>
        ''' Leaves Rights, Firstname and Lastname as Nothing and IsActive False; LastLogin gets a
        ''' fixed early date rather than Date.MinValue.
        ''' </summary>
        Public Sub New()
            GUID = ""
            AgentType = Enums.AgentType.Agent
            AgentLevel = Enums.AgentLevel.NotSet
            Schemes = New ArrayList
            Name = ""
            Email = ""
            LastLogin = New Date(1899, 12, 31)
            CustomerReferer = ""
            CustomerNumber = 0
            CustomerCompany = ""
            CustomerLanguage = Enums.Language.eng

            TranslationsRights = New List(Of TranslationsRight)
        End Sub

        Public Sub New(aGUID As String, aAgentType As Enums.AgentType, aRights As String, aTranslationsRights As String, aFirstname As String, aLastname As String, aEmail As String, aLastLogin As Date, aCustomerReferer As String, aCustomerNumber As Integer, aCustomerCompany As String, aCustomerLanguage As Enums.Language)
            GUID = aGUID
            AgentType = aAgentType
            Name = String.Format("{0} {1}", aFirstname, aLastname)
            Email = aEmail
            LastLogin = aLastLogin
            CustomerReferer = aCustomerReferer
            CustomerNumber = aCustomerNumber
            CustomerCompany = aCustomerCompany
            CustomerLanguage = aCustomerLanguage

            TranslationsRights = New List(Of TranslationsRight)
            ' Types at or below Agent ignore aRights and aTranslationsRights and get a single key
            ' entry with every right, so RightsList stays empty.
            If aAgentType <= Enums.AgentType.Agent Then
                TranslationsRights.Add(New TranslationsRight With {.IsKey = True, .LanguageCode = 0, .Read = True, .Write = True, .Delete = True})
            Else
                RightsList = Common.ParseStringToListOfInt(aRights, ";")

                ' VB compares a Nothing string as "", so both Nothing and "" skip parsing and
                ' leave TranslationsRights empty.
                If aTranslationsRights > "" Then
                    'key,1,1,1
                    '1,0,1,1
                    Dim sArTranslationsRights() As String = Split(aTranslationsRights, ";")
                    ' Each entry reads "code,read,write,delete"; missing trailing parts stay
                    ' False. E.g. "1,0,1,1" gives LanguageCode 1, Read False, Write True, Delete
                    ' True.
                    For Each s As String In sArTranslationsRights
                        Dim languageCode As String = ""
                        Dim read As Boolean = False
                        Dim write As Boolean = False
                        Dim delete As Boolean = False

                        Dim part() As String = Split(s, ",")
                        ' The late-bound string-to-Boolean and CInt conversions throw on bad text,
                        ' e.g. "yes" or a blank code from a trailing ";". The empty Catch then
                        ' drops only that entry, because Add is the last step, and the entries
                        ' already added are kept.
                        Try
                            If part.Length > 0 Then
                                languageCode = part(0)
                            End If
                            If part.Length > 1 Then
                                read = part(1)
                            End If
                            If part.Length > 2 Then
                                write = part(2)
                            End If
                            If part.Length > 3 Then
                                delete = part(3)
                            End If

                            ' "key" in any letter case becomes the key entry with LanguageCode 0,
                            ' e.g. "KEY,1,1,1" grants all three rights on keys.
                            If String.Equals(languageCode, "key", StringComparison.CurrentCultureIgnoreCase) Then
                                TranslationsRights.Add(New TranslationsRight With {.LanguageCode = 0, .IsKey = True, .Read = read, .Write = write, .Delete = delete})
                            Else
                                TranslationsRights.Add(New TranslationsRight With {.LanguageCode = CInt(languageCode), .Read = read, .Write = write, .Delete = delete})
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Sets only identity, name, rights and schemes; AgentLevel, the customer fields and
        ''' TranslationsRights keep their declaration defaults, and no key entry is added for lower
        ''' types.
        ''' </summary>
        Public Sub New(aGUID As String, aAgentType As Enums.AgentType, aRights As String, aSchemes As String, aFirstname As String, aLastname As String, aEmail As String, aLastLogin As Date)
            GUID = aGUID
            AgentType = aAgentType
            Schemes = New ArrayList
            Name = String.Format("{0} {1}", aFirstname, aLastname)
            Email = aEmail
            LastLogin = aLastLogin
            ' Rights and schemes are parsed only above Agent; at or below it, RightsList and
            ' Schemes stay empty.
            If aAgentType > Enums.AgentType.Agent Then
                RightsList = Common.ParseStringToListOfInt(aRights, ";")
                Schemes = Common.StringToArrayList(aSchemes, ";", GetType(String))
            End If
        End Sub

        ''' <summary>
        ''' Same parsing as the overload without aAgentLevel, plus AgentLevel and an empty Schemes
        ''' list; the two parsing blocks are separate copies, so a change to one must be made in
        ''' both.
        ''' </summary>
        Public Sub New(aGUID As String, aAgentType As Enums.AgentType, aAgentLevel As Enums.AgentLevel, aRights As String, aTranslationsRights As String, aFirstname As String, aLastname As String, aEmail As String, aLastLogin As Date, aCustomerReferer As String, aCustomerNumber As Integer, aCustomerCompany As String, aCustomerLanguage As Enums.Language)
            GUID = aGUID
            AgentType = aAgentType
            AgentLevel = aAgentLevel
            Schemes = New ArrayList
            Name = String.Format("{0} {1}", aFirstname, aLastname)
            Email = aEmail
            LastLogin = aLastLogin
            CustomerReferer = aCustomerReferer
            CustomerNumber = aCustomerNumber
            CustomerCompany = aCustomerCompany
            CustomerLanguage = aCustomerLanguage

            TranslationsRights = New List(Of TranslationsRight)
            If aAgentType <= Enums.AgentType.Agent Then
                TranslationsRights.Add(New TranslationsRight With {.IsKey = True, .LanguageCode = 0, .Read = True, .Write = True, .Delete = True})
            Else
                RightsList = Common.ParseStringToListOfInt(aRights, ";")

                If aTranslationsRights > "" Then
                    'key,1,1,1
                    '1,0,1,1
                    Dim sArTranslationsRights() As String = Split(aTranslationsRights, ";")
                    For Each s As String In sArTranslationsRights
                        Dim languageCode As String = ""
                        Dim read As Boolean = False
                        Dim write As Boolean = False
                        Dim delete As Boolean = False

                        Dim part() As String = Split(s, ",")
                        Try
                            If part.Length > 0 Then
                                languageCode = part(0)
                            End If
                            If part.Length > 1 Then
                                read = part(1)
                            End If
                            If part.Length > 2 Then
                                write = part(2)
                            End If
                            If part.Length > 3 Then
                                delete = part(3)
                            End If

                            If String.Equals(languageCode, "key", StringComparison.CurrentCultureIgnoreCase) Then
                                TranslationsRights.Add(New TranslationsRight With {.LanguageCode = 0, .IsKey = True, .Read = read, .Write = write, .Delete = delete})
                            Else
                                TranslationsRights.Add(New TranslationsRight With {.LanguageCode = CInt(languageCode), .Read = read, .Write = write, .Delete = delete})
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Plain holder; the parameterless constructor leaves every property at its type default.
    ''' </summary>
    Class Country
        Public Property GUID As String
        Public Property IsActive As Boolean
        Public Property Name As String
        Public Property ISO2 As String
        Public Property ISO3 As String
        Public Property NumCode As Integer
        Public Property Zone As Integer
        Public Property TaxZone As Integer
        Public Property EnableP2PEncryption As Boolean

        Public Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Public fields rather than properties; both constructors fall back to port 25.
    ''' </summary>
    Public Class SMTP
        Public Host As String
        Public Port As Integer
        Public EnableSSL As Boolean
        Public Username As String
        Public Password As String
        Public EMail As String
        Public Name As String

        Public Sub New()
            Host = ""
            Port = 25
            EnableSSL = False
            Username = ""
            Password = ""
            EMail = ""
            Name = ""
        End Sub
        Public Sub New(inHost As String, inPort As Integer, inEnableSSL As Boolean, inUsername As String, inPassword As String, inEmail As String, inName As String)
            Host = inHost
            ' For an Integer, "= Nothing" means "= 0", so 0 becomes 25 and 587 stays 587; IIf
            ' returns Object, which is converted back to Integer on assignment.
            Port = IIf(inPort = Nothing, 25, inPort)
            EnableSSL = inEnableSSL
            Username = inUsername
            Password = inPassword
            EMail = inEmail
            Name = inName
        End Sub
    End Class

    ''' <summary>
    ''' Holds a single host string, which is "" when built without arguments.
    ''' </summary>
    Public Class EnabledDomain___OBSOLETE
        Public HTTP_HOST As String

        Public Sub New()
            HTTP_HOST = ""
        End Sub
        Public Sub New(inHTTP_HOST As String)
            HTTP_HOST = inHTTP_HOST
        End Sub
    End Class

    Public Class UploadFile
        Public GUID As String
        ''' <summary>
        ''' The member names matter, not just the numbers, because the constructors set FileType by
        ''' comparing each lowercased name with the extension. A new type needs a member named
        ''' exactly like its extension, and "tif" and "tiff" have to stay separate members.
        ''' </summary>
        Enum FileTypes
            NotSet = 0
            png = 11
            jpg = 12
            jpeg = 13
            gif = 14
            bmp = 15
            tif = 16
            tiff = 17
            pdf = 21
            rar = 51
            zip = 61
        End Enum
        Public FileType As FileTypes
        Public FileName As String
        Public FileSize As Integer
        Public FileBytes() As Byte
        Public ImageThumb() As Byte

        ''' <summary>
        ''' Built without content, so FileBytes and ImageThumb stay Nothing and FileSize stays 0.
        ''' </summary>
        Public Sub New(_guid As String, _fileName As String, _fileExtension As String)
            Me.GUID = _guid
            Me.FileType = FileTypes.NotSet
            Me.FileName = _fileName

            ' A Nothing GUID also equals "" here, so both get a new 32-character value from
            ' Common.NewGUID.
            If Me.GUID = "" Then Me.GUID = Common.NewGUID(32)

            ' Keeps only the text after the last backslash, e.g. "C:\tmp\a.PNG" becomes "a.PNG";
            ' forward slashes are not treated as separators.
            If Me.FileName > "" AndAlso Me.FileName.IndexOf("\") > -1 Then
                Me.FileName = Me.FileName.Substring(Me.FileName.LastIndexOf("\") + 1)
            End If

            ' The extension is taken from the last dot onward, e.g. "a.b.jpg" gives ".jpg"; a name
            ' without a dot leaves it "", which matches no member, so FileType stays NotSet.
            If _fileExtension = "" Then
                If Me.FileName > "" AndAlso Me.FileName.Contains(".") Then
                    _fileExtension = Me.FileName.Substring(Me.FileName.LastIndexOf("."))
                End If
            End If

            For Each ft As FileTypes In System.Enum.GetValues(GetType(FileTypes))
                ' The dots are removed and the text lowercased on both sides, so ".JPEG" matches
                ' jpeg (13); appending "" turns a Nothing result from Replace into "" before
                ' ToLower is called.
                If System.Enum.GetName(GetType(FileTypes), ft).ToLower = (Replace(_fileExtension, ".", "") & "").ToLower Then
                    Me.FileType = ft
                End If
            Next
        End Sub
        ''' <summary>
        ''' FileSize is read from _fileBytes.Length, so this overload needs a non-Nothing byte
        ''' array.
        ''' </summary>
        Public Sub New(_guid As String, _fileName As String, fileExtension As String, _fileBytes() As Byte, _imageThumb() As Byte)
            Me.GUID = _guid
            Me.FileType = FileTypes.NotSet
            Me.FileName = _fileName
            Me.FileSize = _fileBytes.Length
            Me.FileBytes = _fileBytes
            Me.ImageThumb = _imageThumb

            If Me.GUID = "" Then Me.GUID = Common.NewGUID(32)

            If Me.FileName > "" AndAlso Me.FileName.IndexOf("\") > -1 Then
                Me.FileName = Me.FileName.Substring(Me.FileName.LastIndexOf("\") + 1)
            End If

            If fileExtension = "" Then
                If Me.FileName > "" AndAlso Me.FileName.Contains(".") Then
                    fileExtension = Me.FileName.Substring(Me.FileName.LastIndexOf("."))
                End If
            End If

            For Each ft As FileTypes In System.Enum.GetValues(GetType(FileTypes))
                If System.Enum.GetName(GetType(FileTypes), ft).ToLower = (Replace(fileExtension, ".", "") & "").ToLower Then
                    Me.FileType = ft
                    ' Names are unique, so stopping at the first match gives the same result as
                    ' the other constructor, which scans every member.
                    Exit For
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A pair of an integer Value and a Name; the parameterless constructor leaves them 0 and
    ''' Nothing.
    ''' </summary>
    Public Class Enumm
        Public Property Value As Integer
        Public Property Name As String

        Public Sub New()
        End Sub
    End Class

End Class
