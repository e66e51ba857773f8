Option Explicit On

Namespace Policy

#Region "Access Methods"

    Public Class PolicyInfo

#Region "Constants"


        Private Const cszHKLM As String = "HKLM\"
        Private Const cszHKCU As String = "HKCU\"
        Private Const cszUSER As String = "USER"
        Private Const cszCOMMA As String = ", "
        Private Const bCASEINSENSITIVE As Boolean = True
        Private Const ciNOTFOUND As Integer = -1

#End Region

#Region "Member Variables"

        ' name of the class sections
        Private m_szClassName As String
        ' class-relative path for the pattern (PC or USER stuff)
        Private m_szNode As String
        'Policy names
        Private m_szPolicyName As String
        'Policy Full names
        Private m_szPolicyFullName As String
        ' OS where supported
        Private m_szSupportedOn As String
        ' verbose description
        Private m_szExplain As String
        ' registry key (folder) where stored
        Private m_szRegKey As String
        ' REGISTRY - registry value holding the pattern
        Private m_szRegSetting As String

        ' REGISTRY - registry value type
        Private m_szRegType As String


#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()

            ' Class, node and key stay unset until the parser supplies them.
            ClearPolicyInfo()

        End Sub

#End Region

#Region "Initialization"
        ' ========================================================================
        ' ' elminate all previous data
        ' =======================================================================
        Public Sub ClearPolicyInfo()

            ' Only the per-policy fields are reset. Class name, node path and registry key are
            ' kept, so a policy inherits the CLASS, the open CATEGORY path and the last KEYNAME
            ' seen before it.
            m_szPolicyName = ""
            m_szSupportedOn = ""
            m_szExplain = ""
            m_szRegSetting = ""
            m_szRegType = ""
            m_szPolicyFullName = ""

        End Sub

#End Region

#Region "Access Functions"
        Public Function GetClassName() As String
            GetClassName = m_szClassName
        End Function

        Public Function GetPolicyName() As String
            GetPolicyName = m_szPolicyName
        End Function

        Public Function GetPolicyFullName() As String
            GetPolicyFullName = m_szPolicyFullName
        End Function
        Public Function GetSupportedOnKey() As String
            GetSupportedOnKey = m_szSupportedOn
        End Function

        Public Function GetExplainText() As String
            GetExplainText = m_szExplain
        End Function

        Public Function GetNode() As String
            GetNode = m_szNode
        End Function


        Public Function GetRegSetting() As String
            GetRegSetting = m_szRegSetting
        End Function

        Public Function GetRegType() As String
            GetRegType = m_szRegType
        End Function

        Public Sub SetClassName(ByVal szClassName As String)
            m_szClassName = szClassName
        End Sub
        Public Sub SetPolicyName(ByVal szPolicyName As String)
            m_szPolicyName = szPolicyName
        End Sub

        Public Sub SetPolicyFullName(ByVal szPolicyFullName As String)
            m_szPolicyFullName = szPolicyFullName
        End Sub

        Public Sub SetSupportedOnKey(ByVal szSupportedOn As String)
            m_szSupportedOn = szSupportedOn
        End Sub
        Public Sub SetExplainText(ByVal szExplain As String)
            m_szExplain = szExplain
        End Sub

        ''' <summary>
        ''' Appends one category level below the path set by SetNode, and each END CATEGORY undoes
        ''' one call through DeleteNode.
        ''' </summary>
        Public Sub AddNode(ByVal szNode As String)
            m_szNode = m_szNode + "\" + szNode
        End Sub

        ''' <summary>
        ''' Removes the last "\"-separated level of the path for END CATEGORY. It returns False and
        ''' leaves the path unchanged when no separator is left, so the root set on a CLASS line is
        ''' never removed. For example, "Administrative Templates\System\Logon" becomes
        ''' "Administrative Templates\System".
        ''' </summary>
        Public Function DeleteNode() As Boolean

            Dim iLoc As Integer

            iLoc = m_szNode.IndexOf("\")
            If iLoc = ciNOTFOUND Then
                Return False
            End If

            iLoc = m_szNode.LastIndexOf("\")

            m_szNode = m_szNode.Substring(0, iLoc)

            Return True

        End Function ' remove last node

        Public Sub SetNode(ByVal szNode As String)
            m_szNode = szNode
        End Sub
        ''' <summary>
        ''' The hive prefix depends on the class name already stored, so the CLASS line must be
        ''' parsed before KEYNAME. "USER" in any case gives HKCU, and any other class gives HKLM.
        ''' For example, class MACHINE with key Software\Policies gives "HKLM\Software\Policies".
        ''' </summary>
        Public Sub SetRegKey(ByVal szRegKey As String)

            'add preceding string based on whether the class is USER
            If String.Compare(m_szClassName, cszUSER, bCASEINSENSITIVE) = 0 Then
                m_szRegKey = cszHKCU + szRegKey
            Else
                m_szRegKey = cszHKLM + szRegKey
            End If

        End Sub

        ' called twice for dropdown boxes
        Public Sub AddRegSetting(ByVal szRegValue As String)
            ' Each entry is the current key, plus "!" and the value when a value is given, and
            ' entries are joined with ", ". For example, key HKCU\Software\X with values A then B
            ' gives "HKCU\Software\X!A, HKCU\Software\X!B".
            If ((m_szRegSetting <> "" Or m_szRegSetting <> Nothing)) Then
                m_szRegSetting = m_szRegSetting + cszCOMMA
            End If

            If (szRegValue = Nothing Or szRegValue = "") Then
                m_szRegSetting = m_szRegSetting + m_szRegKey
            Else
                m_szRegSetting = m_szRegSetting + m_szRegKey + "!" + szRegValue
            End If

        End Sub

        Public Sub AddRegType(ByVal szRegType As String)
            m_szRegType = m_szRegType + szRegType
        End Sub

#End Region

    End Class ' end PolicyInfo class

#End Region

End Namespace
