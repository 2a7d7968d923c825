Partial Public Class Zaloha_puvodni_reseni_menu


End Class
