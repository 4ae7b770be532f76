' Stand-in for the maker's licence and activation library, which can't be had here. It holds only
' the members that fenlaLio.ValidateLicenseAndActivation calls, and it always refuses: there is no
' activation, no trusted purchaser, no key and no licence statement, whatever the root or the date.
Namespace Global.iBell_Plus_Lib

    Public Class LicenseAndActivationInfo

        Public Sub New(ByVal strRootPath As String, ByVal blnIsController As Boolean)
        End Sub

        Public Sub GetInitialCode()
        End Sub

        Public Function VerifyLicenseCategoryCodeInDllandDb() As Boolean
            Return False
        End Function

        Public Function IsFirstTimeRun() As Boolean
            Return False
        End Function

        Public Function AddTrialorDataInRegAndDB() As Boolean
            Return False
        End Function

        Public Function ResetLeaseStartDateInDbIfRequired() As Boolean
            Return False
        End Function

        Public Function AddLeaseOrPurchaseIndicatorInReg() As Boolean
            Return False
        End Function

        Public Function IsTrustedPurchaser() As Boolean
            Return False
        End Function

        Public ReadOnly Property TimeIsUpForTrialOrLeaseExpiryReminder As Boolean
            Get
                Return True
            End Get
        End Property

        Public Function TrialOrLeaseRemainingDays() As Integer
            Return 0
        End Function

        Public Function ValidateActivationKey(ByVal strKey As String, ByVal blnSave As Boolean) As Boolean
            Return False
        End Function

        Public Function GetLicenseStatement() As String
            Return ""
        End Function

    End Class

End Namespace
