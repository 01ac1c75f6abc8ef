' Helpers shared by the integration code (imported as CoreBankingIntegrationLib.CommonFunctions).
Namespace Global.CoreBankingIntegrationLib
    Public Module CommonFunctions
    End Module
End Namespace
