Partial Class AboutUs

End Class
