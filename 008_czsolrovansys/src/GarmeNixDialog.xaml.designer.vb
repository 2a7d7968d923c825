Partial Public Class GarmeNixDialog
    
    '''<summary>
    '''grdMistoProObjekt name field
    '''</summary>
    Friend WithEvents grdMistoProObjekt As Global.System.Windows.Controls.Grid
    
End Class
