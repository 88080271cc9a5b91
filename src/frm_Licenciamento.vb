Public Class frm_Licenciamento

End Class
