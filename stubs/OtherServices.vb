' Stand-ins for the food benefits, login and system parameter modules, which are not in this
' repository: their service interfaces, the system parameter entity, and small in-memory services.
' Sign-in itself is not rebuilt: the login service gives the staff member it was given.
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities

Namespace TALMEBEX.FoodBenefits.Interface.Services

    Public Interface IFoodBenefitService
        Function GetParticipantProfile(ByVal part As cParticipant, ByVal rx As cParticipantRX, ByVal fromDt As Date, ByVal toDt As Date) As cPProfileReadOnly
    End Interface

    ''' <summary>
    ''' In-memory food benefit service: the profile of a prescription, through the food rule service.
    ''' </summary>
    Public Class FoodBenefitService
        Implements IFoodBenefitService

        Private ReadOnly _foodRuleService As IFoodRuleService

        Public Sub New(ByVal foodRuleService As IFoodRuleService)
            _foodRuleService = foodRuleService
        End Sub

        Public Function GetParticipantProfile(ByVal part As cParticipant, ByVal rx As cParticipantRX, ByVal fromDt As Date, ByVal toDt As Date) As cPProfileReadOnly Implements IFoodBenefitService.GetParticipantProfile
            Return _foodRuleService.GetParticipantProfile(rx.PPro_ID)
        End Function
    End Class

End Namespace

Namespace TALMEBEX.LoginController.Interface.Services

    Public Interface ILoginService
        Function GetStfpID() As Guid
    End Interface

    ''' <summary>
    ''' In-memory login service: gives the staff member it was given.
    ''' </summary>
    Public Class LoginService
        Implements ILoginService

        Public Property StfpID As Guid

        Public Function GetStfpID() As Guid Implements ILoginService.GetStfpID
            Return StfpID
        End Function
    End Class

End Namespace

Namespace TALMEBEX.SystemParameterController.Interface.BusinessEntities

    Public Class cSystemParameter
        Public Property Name As String
        Public Property CharacterValue As String
        Public Property DecimalValue As Decimal?
    End Class

End Namespace

Namespace TALMEBEX.SystemParameterController.Interface.Services

    Public Interface ISystemParameterService
        Function GetSystemParameter(ByVal name As String) As cSystemParameter
    End Interface

    ''' <summary>
    ''' In-memory system parameter service: finds a parameter by name, Nothing when there is none.
    ''' </summary>
    Public Class SystemParameterService
        Implements ISystemParameterService

        Public Property Parameters As New ClientList(Of cSystemParameter)

        Public Function GetSystemParameter(ByVal name As String) As cSystemParameter Implements ISystemParameterService.GetSystemParameter
            Return Parameters.Find(Function(item) item.Name = name)
        End Function
    End Class

End Namespace
