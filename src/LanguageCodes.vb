''' <summary>
''' Spanish is 3082 here but 1034 as Enums.Language.spa.
''' </summary>
Public Enum LanguageCodes
    German = 1031
    English = 1033
    French = 1036
    Spanish = 3082
    Italian = 1040
End Enum
