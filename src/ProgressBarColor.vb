Public Enum ProgressBarColor
    Green
End Enum
