' Eighteen speaker positions numbered 0 to 17, with front left first and top back right last.
Option Strict On

Public Enum Speaker
    FrontLeft
    FrontRight
    FrontCenter
    LowFrequency
    BackLeft
    BackRight
    FrontLeftOfCenter
    FrontRightOfCenter
    BackCenter
    SideLeft
    SideRight
    TopCenter
    TopFrontLeft
    TopFrontCenter
    TopFrontRight
    TopBackLeft
    TopBackCenter
    TopBackRight
End Enum
