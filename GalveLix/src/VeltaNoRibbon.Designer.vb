Partial Class VeltaNoRibbon

End Class
