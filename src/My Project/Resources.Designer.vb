' Strongly typed access to Resources.resx.
Namespace My.Resources
    Friend Module Resources
        Private _rm As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If _rm Is Nothing Then _rm = New Global.System.Resources.ResourceManager("Lordaren.Progs.MajIC.Resources", GetType(Resources).Assembly)
                Return _rm
            End Get
        End Property

        Friend ReadOnly Property majic_main As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("majic_main"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property majic_updating As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("majic_updating"), Global.System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
