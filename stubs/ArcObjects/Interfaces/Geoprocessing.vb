' ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Geoprocessing のインターフェースと列挙型 (このプロジェクトのコードが呼ぶものだけ)
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Public Enum esriGPParameterDirection
        esriGPParameterDirectionInput = 0
        esriGPParameterDirectionOutput = 1
    End Enum

    Public Enum esriGPParameterType
        esriGPParameterTypeRequired = 0
        esriGPParameterTypeOptional = 1
        esriGPParameterTypeDerived = 2
    End Enum

    Public Interface IGPFunction
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        ReadOnly Property ParameterInfo As IArray
        ReadOnly Property FullName As IName
        ReadOnly Property HelpFile As String
        ReadOnly Property HelpContext As Integer
        ReadOnly Property MetadataFile As String
        ReadOnly Property DialogCLSID As UID
        Function GetRenderer(ByVal pParam As IGPParameter) As Object
        Function IsLicensed() As Boolean
        Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
    End Interface

    Public Interface IGPFunction2
        Inherits IGPFunction
        Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager)
        Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages)
    End Interface

    Public Interface IGPFunctionFactory
        ReadOnly Property Name As String
        ReadOnly Property [Alias] As String
        ReadOnly Property CLSID As UID
        Function GetFunction(ByVal Name As String) As IGPFunction
        Function GetFunctionName(ByVal Name As String) As IGPName
        Function GetFunctionNames() As IEnumGPName
        Function GetFunctionEnvironments() As IEnumGPEnvironment
    End Interface

    Public Interface IGPFunctionName
        Inherits IGPName
    End Interface

    Public Interface IEnumGPEnvironment
        ''' <summary>
        ''' Only Reset is declared here, while the library's IEnumGPEnvironment also has Next, so
        ''' environments cannot be walked through this stub.
        ''' </summary>
        Sub Reset()
    End Interface

    ''' <summary>
    ''' This stub declares no members, whereas the library's IGPEnvironmentManager has members, so
    ''' code built on it can only hold the manager and pass it along.
    ''' </summary>
    Public Interface IGPEnvironmentManager
    End Interface

    Public Interface IGPParameter
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        ReadOnly Property DataType As IGPDataType
        ReadOnly Property Value As IGPValue
        ReadOnly Property Direction As esriGPParameterDirection
        ReadOnly Property ParameterType As esriGPParameterType
        ReadOnly Property Domain As IGPDomain
        ReadOnly Property Enabled As Boolean
    End Interface

    Public Interface IGPParameter2
        Inherits IGPParameter
    End Interface

    Public Interface IGPParameter3
        Inherits IGPParameter2
        ReadOnly Property Category As String
    End Interface

    Public Interface IGPParameterEdit
        Inherits IGPParameter
        Shadows Property Name As String
        Shadows Property DisplayName As String
        Shadows Property DataType As IGPDataType
        Shadows Property Value As IGPValue
        Shadows Property Direction As esriGPParameterDirection
        Shadows Property ParameterType As esriGPParameterType
        Shadows Property Domain As IGPDomain
        Shadows Property Enabled As Boolean
    End Interface

    Public Interface IGPParameterEdit2
        Inherits IGPParameterEdit
    End Interface

    Public Interface IGPParameterEdit3
        Inherits IGPParameterEdit2, IGPParameter3
        Shadows Property Category As String
    End Interface

    Public Interface IGPUtilities
        Function UnpackGPValue(ByVal Value As Object) As IGPValue
        Sub PackGPValue(ByVal Value As IGPValue, ByVal Parameter As IGPParameter)
        Function InternalValidate(ByVal paramInfo As IArray, ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal delayedValidation As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Function OpenDataset(ByVal Value As IGPValue) As IDataset
    End Interface

    Public Interface IGPUtilities2
        Inherits IGPUtilities
    End Interface

    Public Interface IGPUtilities3
        Inherits IGPUtilities2
    End Interface

End Namespace
