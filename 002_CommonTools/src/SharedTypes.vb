' Declares a property-spec event delegate and the enums choosing which axis side a series uses.
Imports System
Imports System.Drawing.Drawing2D

Public Delegate Sub PropertySpecEventHandler(ByVal sender As Object, ByVal e As PropertySpecEventArgs)

Public Enum LeftOrRight
    LeftAxis
    RightAxis
End Enum

Public Enum TopOrBottom
    TopAxis
    BottomAxis
End Enum
