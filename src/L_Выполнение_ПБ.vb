''' <summary>
''' Declares an empty class that has no fields, methods or behavior.
''' </summary>
Class L_Выполнение_ПБ

End Class
