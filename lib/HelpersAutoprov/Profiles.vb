Namespace HelpersAutoprov

    ''' <summary>The schemes (profiles) from the database, cached in Application("AppVarName_Profiles").</summary>
    Public Class Profiles

        ''' <summary>The profile of the scheme; Nothing when the cache has none (reload it with Application.SetApplicationGlobalVariable("AppVarName_Profiles", True)).</summary>
        Public Shared Function GetProfile(schemeGUID As String) As AutoprovLibs.v2.Structures.AutoprovProfile
            Dim profiles As List(Of AutoprovLibs.v2.Structures.AutoprovProfile) = Application.GetApplicationGlobalVariable("AppVarName_Profiles")
            Return profiles.Find(Function(x) x.Scheme.GUID = schemeGUID)
        End Function

        ''' <summary>All schemes with their AprParams (ParamType 0) and SDK library parameters (ParamType 1).</summary>
        Friend Shared Function LoadProfiles() As List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
            Dim tSchemes As String = DB.GetTableName(AutoprovConsts.dbTables.terzbautoprov_schemes)
            Dim tParams As String = DB.GetTableName(AutoprovConsts.dbTables.terzbautoprov_schemes_params)

            Dim profiles As New Dictionary(Of String, AutoprovLibs.v2.Structures.AutoprovProfile)
            For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(String.Format("SELECT GUID, active, isBrand, trialDays, validUntil, SoftwareType FROM {0}", tSchemes)).Rows
                Dim profile As New AutoprovLibs.v2.Structures.AutoprovProfile
                With profile.Scheme
                    .GUID = CStr(row("GUID"))
                    .active = CBool(row("active"))
                    .isBrand = CBool(row("isBrand"))
                    .trialDays = CInt(row("trialDays"))
                    .validUntil = CDate(row("validUntil"))
                    .SoftwareType = CInt(row("SoftwareType"))
                End With
                profiles(profile.Scheme.GUID) = profile
            Next

            For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(String.Format("SELECT SchemeGUID, ParamType, Name, Value FROM {0} ORDER BY ID", tParams)).Rows
                Dim profile As AutoprovLibs.v2.Structures.AutoprovProfile = Nothing
                If Not profiles.TryGetValue(CStr(row("SchemeGUID")), profile) Then Continue For
                Dim param As New PhoneParams.AprParam(CStr(row("Name")), If(IsDBNull(row("Value")), "", CStr(row("Value"))))
                If CInt(row("ParamType")) = 1 Then profile.LibParams.Params.Add(param) Else profile.AprParams.Add(param)
            Next

            Return profiles.Values.ToList
        End Function

    End Class

End Namespace
