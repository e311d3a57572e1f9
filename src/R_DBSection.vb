Imports System.Configuration

''' <summary>
''' The configuration section SollaniaSectionGroup/R_DBSection that R_Db reads: the command timeout
''' and the named connections.
''' </summary>
Public Class R_DBSection
    Inherits ConfigurationSection

    ''' <summary>
    ''' CommandTimeout is read through the base indexer and falls back to 600 when the section omits
    ''' the attribute, so code that reads it always gets a number.
    ''' </summary>
    <ConfigurationProperty("CommandTimeout", DefaultValue:=600)>
    Public ReadOnly Property CommandTimeout As Integer
        Get
            Return CInt(Me("CommandTimeout"))
        End Get
    End Property

    ''' <summary>
    ''' The element holding the named connection entries; the collection class below turns each of
    ''' its entries into one R_DBConfig.
    ''' </summary>
    <ConfigurationProperty("R_DBConfigs")>
    Public ReadOnly Property R_DBConfigs As R_DBConfigCollection
        Get
            Return CType(Me("R_DBConfigs"), R_DBConfigCollection)
        End Get
    End Property
End Class

''' <summary>
''' The connections, each added by name; an unknown name gives Nothing.
''' </summary>
Public Class R_DBConfigCollection
    Inherits ConfigurationElementCollection

    ''' <summary>
    ''' Lookup goes through BaseGet with the same key that GetElementKey produces, so the name given
    ''' here must match an entry's Name attribute.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal pcName As String) As R_DBConfig
        Get
            Return CType(BaseGet(pcName), R_DBConfig)
        End Get
    End Property

    ''' <summary>
    ''' The configuration system calls this for each entry it reads inside R_DBConfigs, before
    ''' filling in that entry's attributes.
    ''' </summary>
    Protected Overrides Function CreateNewElement() As ConfigurationElement
        Return New R_DBConfig()
    End Function

    ''' <summary>
    ''' Name is the key of each entry, which is what lets the Item property above find a connection
    ''' by name.
    ''' </summary>
    Protected Overrides Function GetElementKey(ByVal poElement As ConfigurationElement) As Object
        Return CType(poElement, R_DBConfig).Name
    End Function
End Class

Public Class R_DBConfig
    Inherits ConfigurationElement

    ''' <summary>
    ''' Name, ConnectionString and ProviderName are all required, so an entry missing any of them
    ''' makes the section fail to load.
    ''' </summary>
    <ConfigurationProperty("Name", IsRequired:=True, IsKey:=True)>
    Public ReadOnly Property Name As String
        Get
            Return CStr(Me("Name"))
        End Get
    End Property

    <ConfigurationProperty("ConnectionString", IsRequired:=True)>
    Public ReadOnly Property ConnectionString As String
        Get
            Return CStr(Me("ConnectionString"))
        End Get
    End Property

    <ConfigurationProperty("ProviderName", IsRequired:=True)>
    Public ReadOnly Property ProviderName As String
        Get
            Return CStr(Me("ProviderName"))
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other attributes, this one is optional and gives "Password" when left out.
    ''' </summary>
    <ConfigurationProperty("KeywordForPassword", DefaultValue:="Password")>
    Public ReadOnly Property KeywordForPassword As String
        Get
            Return CStr(Me("KeywordForPassword"))
        End Get
    End Property
End Class
