Namespace OM_CustInfo
''' <summary>
''' The framework names that OM_Purchase_1 writes as FRW.… and TTDataAccess.… : its own Imports make
''' FRW mean TTDataAccess.FRW, and TTDataAccess is the root namespace inside the class, so these
''' nested classes lead those names to the framework's classes (they add nothing to them).
''' </summary>
Partial Public Class OM_Purchase_1
    Private Class FRW
        Public Class CBS_Config
            Public Class CBS_Config : Inherits Global.WELNONOFRW.FRW.CBS_Config.CBS_Config : End Class
        End Class
        Public Class TTSeqCreator
            Public Class DAComCon_SeqCreator : Inherits Global.WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator : End Class
        End Class
        Public Class TTUnAuthorized
            Public Class TTUnAuthorized : Inherits Global.WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized : End Class
        End Class
    End Class
    Private Class TTDataAccess
        Public Class DAComCon : Inherits Global.TTDataAccess.FRW.TTDataAccess.DAComCon : End Class
        Public Class FRW
            Public Class TTDataAccess
                Public Class DAComCon : Inherits Global.TTDataAccess.FRW.TTDataAccess.DAComCon : End Class
            End Class
        End Class
    End Class
End Class
End Namespace
