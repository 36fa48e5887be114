' Decides whether an agent may use a page or an action and, when not, replaces the page body with
' a message. Agents whose AgentType is below Enums.AgentType.Agent pass every agent-based check;
' all others need the right in their RightsList. The ArrayList overloads do the same using an
' explicit super-admin flag.
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PageRights

    ''' <summary>
    ''' hasShowRight and hasEditRight act as flags: their bitwise Or is 0 only when both are 0, and
    ''' only then is access refused. A refused agent is sent to the panel bar URL of the first right
    ''' in its list if a row with that right exists. Response.Redirect ends the request there, so
    ''' the page is cleared only when no redirect happens.
    ''' </summary>
    Public Shared Sub HasPageRights(agent As Structures.Agent, hasShowRight As Integer, hasEditRight As Integer, noRightText As String, Optional dtPanelbar As DataTable = Nothing)

        Dim _firstRight As Integer
        Dim scrRow As DataRow()

        If (hasShowRight Or hasEditRight) = 0 Then
            ' Agents below the Agent type keep the page unchanged.
            If agent.AgentType < Enums.AgentType.Agent Then
                Exit Sub
            End If

            If agent.RightsList.Count > 0 AndAlso dtPanelbar IsNot Nothing Then
                'see if an accesible pagebar item exists

                _firstRight = agent.RightsList.Item(0)
                scrRow = dtPanelbar.Select("right=" & _firstRight)
                If scrRow.Count > 0 Then
                    'yes, redirect
                    Dim _url As String = scrRow(0).Item("navigationUrl")
                    HttpContext.Current.Response.Redirect(_url)
                End If
            End If

            ClearPageControls(noRightText)
        End If

    End Sub

    Public Shared Sub HasPageRights(agentIsSuperAdmin As Boolean, agentRights As ArrayList, showRight As Integer, editRight As Integer, noRightText As String)
        ' VB Or evaluates every operand, so agentRights must not be Nothing, even for a super
        ' admin.
        Dim _hasPageRights As Boolean = agentIsSuperAdmin Or agentRights.Contains(showRight) Or agentRights.Contains(editRight)
        If Not _hasPageRights Then
            ClearPageControls(noRightText)
        End If
    End Sub

    Public Shared Function HasRight(agent As Structures.Agent, right As Integer) As Boolean
        Return agent.AgentType < Enums.AgentType.Agent Or agent.RightsList.Contains(right)
    End Function

    Public Shared Function HasRight(agent As Structures.Agent, rightShow As Integer, rightEdit As Integer) As Boolean
        Return agent.AgentType < Enums.AgentType.Agent Or agent.RightsList.Contains(rightShow) Or agent.RightsList.Contains(rightEdit)
    End Function

    Public Shared Function HasRight(agentIsSuperAdmin As Boolean, agentRights As ArrayList, right As Integer) As Boolean
        Return agentIsSuperAdmin Or agentRights.Contains(right)
    End Function

    Public Shared Function HasRight(agentIsSuperAdmin As Boolean, agentRights As ArrayList, rightShow As Integer, rightEdit As Integer) As Boolean
        Return agentIsSuperAdmin Or agentRights.Contains(rightShow) Or agentRights.Contains(rightEdit)
    End Function

    <Obsolete>
    Public Shared Sub OBSOLETE_ClearPageControls(noRightText As String)
        Dim _page As Page = CType(HttpContext.Current.Handler, Page)

        For Each _ctrl As Control In _page.Controls
            _ctrl.Visible = False
        Next

        If noRightText > "" Then
            _page.Response.Write(noRightText)
        End If

    End Sub


    ''' <summary>
    ''' Prefers a control with ID cph and replaces its children with a label holding the text.
    ''' Without it, every top-level control is hidden and a non-empty text is written straight to
    ''' the response; Nothing counts as empty in the &gt; "" test.
    ''' </summary>
    Public Shared Sub ClearPageControls(noRightText As String)

        Dim _page As Page = CType(HttpContext.Current.Handler, Page)

        Dim _cph As ContentPlaceHolder = _page.FindControl("cph")

        If _cph IsNot Nothing Then
            _cph.Controls.Clear()
            _cph.Controls.Add(New Label With {.Text = noRightText})
        Else
            For Each _ctrl As Control In _page.Controls
                _ctrl.Visible = False
            Next

            If noRightText > "" Then
                _page.Response.Write(noRightText)
            End If
        End If
    End Sub

End Class
