' Progress bar states sent as PBM_SETSTATE's wParam (PBST_NORMAL, PBST_ERROR, PBST_PAUSED).
Public Enum ProgressBarColor
    Green = 1
    Red = 2
    Yellow = 3
End Enum
