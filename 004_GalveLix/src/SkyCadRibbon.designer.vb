Partial Class SkyCadRibbon

End Class
