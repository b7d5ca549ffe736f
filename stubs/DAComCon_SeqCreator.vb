' Stand-in for the maker's WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator: the screens create it
' and call none of its members.
Namespace WELNONOFRW.FRW.TTSeqCreator
    Public Class DAComCon_SeqCreator
    End Class
End Namespace
