Namespace Cylaza.Mediware.CAS.Domain
    Public Class SettingsBLL

        Public Function GetFinancialYear(ByVal value As DateTime) As String
            ' Finds the financial year whose inclusive from–to range holds the day, and returns an
            ' empty string when none does.
            Dim _dt = Db.GetTable("SELECT fy_code FROM fin_year WHERE @p0::date BETWEEN fy_from AND fy_to", value)
            Return If(_dt.Rows.Count > 0, CStr(_dt.Rows(0)(0)), "")
        End Function
    End Class
End Namespace
