' Enumerates four effect choices: none, or one of three fade modes.
Namespace Calvotra.ngMedia
Public Enum PhotoEffect
    None
    Fade
    FadeOutIn
    FadeIn
End Enum


End Namespace
