Partial Public Class AdvertLineControl
    Inherits Global.System.Windows.Controls.UserControl
    
    '''<summary>
    '''ThisControl Name field
    '''</summary>
    Friend WithEvents ThisControl As Global.GaldeLio.MyriadDatabaseCore5.AdvertLineControl
    
    '''<summary>
    '''AssignmentsGrid Name field
    '''</summary>
    Friend WithEvents AssignmentsGrid As Global.System.Windows.Controls.DataGrid
    
    '''<summary>
    '''TailMediaIdUpDown Name field
    '''</summary>
    Friend WithEvents TailMediaIdUpDown As Global.Xceed.Wpf.Toolkit.IntegerUpDown
End Class
