' Named Integer codes used as context property keys; each member has a fixed hexadecimal value.
Namespace App.DiskManagement.Views
Friend Enum ClContextProperties As Integer
    Platform = &H1084
    CL_GL_CONTEXT_KHR = &H2008
    CL_EGL_DISPLAY_KHR = &H2009
    CL_GLX_DISPLAY_KHR = &H200A
    CL_WGL_HDC_KHR = &H200B
    CL_CGL_SHAREGROUP_KHR = &H200C
End Enum
End Namespace
