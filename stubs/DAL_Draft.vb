' Stand-in for the maker's WELNONOFRW.FRW.TTDraft.DAL_Draft: drafts of screens.
Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft
    End Class
End Namespace
