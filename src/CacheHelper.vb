' Wraps the ASP.NET cache of the current request as a shared, name-indexed property for reading
' and writing entries.
Imports System.Web
Friend Class CacheHelper
    Public Shared property Cache(ByVal name As string) As Object
        Get
            Return HttpContext.Current.Cache(name)
        End Get

        Set(ByVal value As Object)
            'Insert method
            If HttpContext.Current.Cache(name) Is Nothing Then
                HttpContext.Current.Cache.Insert(name,value,Nothing, Now.AddMinutes(60), System.Web.Caching.Cache.NoSlidingExpiration)
            Else
                HttpContext.Current.Cache(name) = Value
            End If
        End Set
    End Property
End Class
