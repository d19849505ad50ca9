''' <summary>
''' Host commands about the screen's build steps (WindowReturnClass.AddCommand kinds). The values
''' lie above the plain numeric kinds 1..7 so that both can share one command list.
''' </summary>
Public Enum WindowCommandEnum
    fromWindowClassSetBuildStep = 20
    fromWindowClassDoBuildStep = 21
    fromWindowClassQueueBuildStep = 22
    fromWindowClassAssignProductDependables = 23
End Enum
