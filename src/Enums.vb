''' <summary>
''' Holds integer-backed enums shared across the program: support-ticket settings nested in
''' SupportTickets, agent ranks and kinds, input-check and random-string modes, languages, gender,
''' name formats, screen positions and a service request type. Every member has an explicit value,
''' so the numbers do not depend on declaration order.
''' </summary>
Public Module Enums

    Public Class SupportTickets

        Public Enum EntryType As Integer
            Question = 1
            Answer = 2
        End Enum

        Public Enum HandlingTime As Integer
            VeryHigh = 12
            High = 24
            Middle = 48
            Low = 72
        End Enum

        ''' <summary>
        ''' A lower number means more urgent, in the same order as HandlingTime, so an ascending
        ''' sort puts VeryHigh (1) first.
        ''' </summary>
        Public Enum Priority As Integer
            VeryHigh = 1
            High = 2
            Middle = 3
            Low = 4
        End Enum

        Public Enum Search As Integer
            NotSet = 0
            TicketID = 1
            Customer = 2
            Email = 3
            Subject = 4
            Content = 5
            SubjectAndContent = 6
        End Enum

        ''' <summary>
        ''' Values skip 4 to 7, so Closed (8) and Deleted (9) sit apart from the open states, and a
        ''' test such as value &lt; 8 picks out the open ones.
        ''' </summary>
        Public Enum Status As Integer
            NewTicket = 0
            Answered = 1
            NewEntry = 2
            AnswerNotSent = 3
            Closed = 8
            Deleted = 9
        End Enum

    End Class

    ''' <summary>
    ''' Odd numbers rise with rank, so numeric comparison orders agents, for example Manager (5)
    ''' &gt; Member (3). NotSet (0) is below all of them.
    ''' </summary>
    Public Enum AgentLevel As Integer
        NotSet = 0
        Viewer = 1
        Member = 3
        Manager = 5
        TeamLeader = 7
        Supervisor = 9
    End Enum

    ''' <summary>
    ''' RealSuperAdmin is 0, the value an AgentType field holds before anything is assigned.
    ''' </summary>
    Public Enum AgentType As Integer
        RealSuperAdmin = 0
        SuperAdmin = 1
        Agent = 2
        SupportTicketCustomer = 5
    End Enum

    Public Enum CheckInputType As Integer
        numeric = 0
        alphaNumeric = 1
        lowerAlphaNumeric = 2
        upperAlphaNumeric = 3
        password = 4
        licid = 5
        e5PurchaseId = 6
        email = 7
        phone = 8
        gcmClientST = 9
    End Enum

    Public Enum GenderType As Integer
        NotSet = 0
        Male = 1
        Female = 2
    End Enum

    ''' <summary>
    ''' por (2070) and chi (2052) break the 1025 to 1055 run, and 1028 and 1046 are absent.
    ''' </summary>
    Public Enum Language As Integer
        ara = 1025
        bul = 1026
        cat = 1027
        cze = 1029
        dan = 1030
        deu = 1031
        gre = 1032
        eng = 1033
        spa = 1034
        fin = 1035
        fra = 1036
        heb = 1037
        hun = 1038
        ice = 1039
        ita = 1040
        jap = 1041
        kor = 1042
        dut = 1043
        nor = 1044
        pol = 1045
        por = 2070
        rae = 1047
        rom = 1048
        rus = 1049
        cro = 1050
        slo = 1051
        alb = 1052
        swe = 1053
        tha = 1054
        tur = 1055
        chi = 2052
    End Enum

    Public Enum NameFormatType As Integer
        FL = 0
        GFL = 1
        _fL = 2
    End Enum

    Public Enum RamdomType As Integer
        Numeric = 0
        AlphaNumeric = 1
        Alpha = 2
        Hexadecimal = 3
        LowerAlphanumeric = 4
        UpperAlphaNumeric = 5
        LowerAlpha = 6
        UpperAlpha = 7
        LowerHexadecimal = 8
        UpperHexadecimal = 9
    End Enum

    ''' <summary>
    ''' NotSet and TopLeft share 0, so a stored 0 cannot tell them apart, and ToString may return
    ''' either name.
    ''' </summary>
    Public Enum ScreenPosition As Integer
        NotSet = 0
        TopLeft = 0
        TopCenter = 1
        TopRight = 2
        MiddleLeft = 3
        MiddleCenter = 4
        MiddleRight = 5
        BottomLeft = 6
        BottomCenter = 7
        BottomRight = 8
    End Enum

    Public Enum ServiceRequestType As Integer
        paypal = 866
    End Enum

End Module
