Imports System.Xml
Imports Albezo.CommonServices

Public Class TblParam
    Private m_strName As String = String.Empty
    Private m_bolIsPrimaryId As Boolean = False
    Private m_intSqlIndex As Integer = -1
    ''' <summary>
    ''' Parameter Name, if this property sets same name as a field in a table, the value of the parameter will be replaced by the field value
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(ByVal Value As String)
            m_strName = Value
        End Set
    End Property
    ''' <summary>
    ''' Specify if parameter is primary id in a table, if this property is true, Name property will not be assigned and ignord
    ''' </summary>
    Public Property IsPrimaryId() As Boolean
        Get
            Return m_bolIsPrimaryId
        End Get
        Set(ByVal Value As Boolean)
            m_bolIsPrimaryId = Value
        End Set
    End Property
    ''' <summary>
    ''' Index of parameter in Sql Clause, default is -1 (is not part of Sql Clause).  The user defined select sql clause will be search by ?
    ''' . For ex: parameter list contains BudId and ClientId, the Sql Command returned may contains only one '?', In this case, both of BudId and ClientId parameter will have the SqlIndex property equal to 0, except only BudId's IsPrimaryId property is True, while ClientId is False
    ''' </summary>
    Public Property SqlIndex() As Integer
        Get
            Return m_intSqlIndex
        End Get
        Set(ByVal Value As Integer)
            If Value < -1 Then
                m_intSqlIndex = -1
            Else
                m_intSqlIndex = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Serialize TblParam object
    ''' </summary>
    ''' <returns>XmlDocument</returns>
    Public Function Serialize() As XmlDocument
        Dim oXml As XmlDocument
        Dim oRoot As XmlElement
        oXml = New XmlDocument
        oXml.LoadXml("<rowParam/>")
        oRoot = oXml.DocumentElement
        Utility.AddANode(oXml, oRoot, "Name", Me.Name)
        Utility.AddANode(oXml, oRoot, "IsPrimaryId", Me.IsPrimaryId)
        Utility.AddANode(oXml, oRoot, "SqlIndex", Me.SqlIndex)
        Return oXml
    End Function
    ''' <summary>
    ''' DeSerialize TblParam from Xml node
    ''' </summary>
    Public Sub DeSerialize(ByRef oNode As XmlElement)
        Me.Name = oNode.SelectSingleNode("Name").InnerText
        Me.IsPrimaryId = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("IsPrimaryId"))
        Me.SqlIndex = Utility.GetXmlNodeInt32Value(oNode.SelectSingleNode("SqlIndex"))
    End Sub
End Class
