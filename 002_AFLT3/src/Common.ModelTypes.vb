Imports System.Runtime.Serialization.Formatters.Binary

Partial Module Common
    ''' <summary>
    ''' Name and byte length of one BGL opcode. aOpCodes is indexed by the opcode value. A negative
    ''' Size means the length varies, and OpCodeSize computes it from the data.
    ''' </summary>
    Public Structure SOPCODE
        Dim Name As String
        Dim Size As Short

        Friend Sub New(ByVal sName As String, ByVal nSize As Short)
            Name = sName
            Size = nSize
        End Sub
    End Structure

    Friend Const BGL_TICK18 As Short = &H5FC
    Friend Const USRVAR As Short = &H312
    Friend Const USRVR2 As Short = &H314
    Friend Const VAR_BASE_LOCAL As Short = &H1
    Friend Const VAR_BASE_GLOBAL As Short = &H0

    Friend Const BGL_ERROR As String = "!*"

#Region "P3D Mesh Supplementary Classes"

    '
    ' / Used during FSX format to P3D format conversion to transform the matrix
    '
    Friend Class Vertex
        Friend X As Single
        Friend Y As Single
        Friend Z As Single
        Friend nX As Single
        Friend nY As Single
        Friend nZ As Single
        Friend tU As Single
        Friend tV As Single
    End Class
#End Region

#Region "Texture"
    ''' <summary>
    ''' Serializable so that DeepCopy can clone it.
    ''' </summary>
    <Serializable()> Friend Class Texture
        '
        ' / Data is serialized only during Copy functions using the DeepCopy option
        '
        Public Name As String = ""          '            AFLT derived file name
        Public Location As String = ""      '            The subdirectory of the model where the file is located (ie, a .xml file name without ".xml")
        Public ToBeSuppressed As Boolean = False
        Public DoNotUse As Boolean = False      '     TRUE = (0x00000200 Do not render material on landing areas)
        Public Night As Boolean = False         '     TRUE = (0x00000040 Render material as if in night mode)
        Public Decal As Boolean = False         '     TRUE = (0x00000080 Render material as a decal)
        Public Category As Integer = 0
        Public FallBack As UInteger = 0
        Public Size_M As Single = 0.0F
        Public MatRef As Boolean = False
        Public FallBack_Edited As Boolean = False
        Public InAllFolder As Boolean = False
        Public Mipmaps As Integer = -1          '            -1 = All; 0 = None; any other number = number of mipmaps
        Public Resize As Integer = 1            '            0 = None; 1 = .5; 2 = .25; 3 = .125  0 = forced
        Public Path As String = ""              '            Actual path of the file associated with the Texture
        Public Width As Integer = 0             '            Not serialized
        Public Height As Integer = 0            '            Not serialized

        Public Function DeepCopy() As Texture
            ' Clones an object
            Return Utilities.DeepCopy(Me)
        End Function

    End Class

    ''' <summary>
    ''' Orders by Name. Name defaults to "", so it is Nothing only if set that way.
    ''' </summary>
    Friend Class Compare_Texture
        Implements IComparer(Of Texture)
        Public Function Compare(x As Texture, y As Texture) As Integer Implements IComparer(Of Texture).Compare
            Return x.Name.CompareTo(y.Name)
        End Function
    End Class

#End Region

#Region "Material Structures"
    ''' <summary>
    ''' Material settings for one element. Serializable so that Clone can go through DeepCopy.
    ''' </summary>
    <Serializable()>
    Public Class Material
        Implements IDisposable       '  indicates the class needs to dispose of its own data set (ie, Arrays)

        ''' <summary>
        ''' Each constant is one bit of Flags. Test a bit with (Flags And Flag_X) &lt;&gt; 0.
        ''' Flag_PrelitVertices is 1 &lt;&lt; 31, which is -2147483648 as an Integer, so "&gt; 0" is
        ''' false for it.
        ''' </summary>
        Friend Const Flag_IsSpecular As Integer = 1 << 0 ' 0x00000001,
        Friend Const Flag_HasDiffuseTexture As Integer = 1 << 1 ' 0x00000002,
        Friend Const Flag_HasBumpMap As Integer = 1 << 2 ' 0x00000004,
        Friend Const Flag_HasSpecularMap As Integer = 1 << 3 ' 0x00000008,
        Friend Const Flag_HasDetailMap As Integer = 1 << 4 ' 0x00000010,
        Friend Const Flag_HasReflectMap As Integer = 1 << 5 ' 0x00000020,
        Friend Const Flag_UseGlobalEnvironmentMap As Integer = 1 << 6 ' Not implemented in P3DFsMaterialEdScene
        Friend Const Flag_HasEmissiveMap As Integer = 1 << 7 ' 0x00000080,
        Friend Const Flag_UseFresnel_Reflection As Integer = 1 << 8 ' 0x00000100 // Not implemented in P3DFsMaterialEdScene
        Friend Const Flag_UseFresnel_Diffuse As Integer = 1 << 9 ' 0x00000200 // Not implemented in P3DFsMaterialEdScene
        Friend Const Flag_UseFresnel_Specular As Integer = 1 << 10 ' 0x00000400 // Not implemented in P3DFsMaterialEdScene
        Friend Const Flag_PrecipitationOffset As Integer = 1 << 11 ' 0x00000800
        Friend Const Flag_ShowPrecipitation As Integer = 1 << 12 ' 0x00001000
        Friend Const Flag_BlendEnv_InvDiffuseAlpha As Integer = 1 << 13 ' 0x00002000
        Friend Const Flag_BlendEnv_SpecularAlpha As Integer = 1 << 14 ' 0x00004000
        Friend Const Flag_AssumeVerticalNormal As Integer = 1 << 15 ' 0x00008000
        Friend Const Flag_ZWriteAlpha As Integer = 1 << 16 ' 0x00010000
        Friend Const Flag_NoZWrite As Integer = 1 << 17 ' 0x00020000,
        Friend Const Flag_Bloom_Copy As Integer = 1 << 18 ' 0x00040000
        Friend Const Flag_Bloom_ModWithAlpha As Integer = 1 << 19 ' 0x00080000
        Friend Const Flag_VolumeShadow As Integer = 1 << 20 ' 0x00100000
        Friend Const Flag_NoShadow As Integer = 1 << 21 ' 0x00200000
        Friend Const Flag_ZTestAlpha As Integer = 1 << 22 ' 0x00400000
        Friend Const Flag_EMode_Blend As Integer = 1 << 23 ' 0x00800000
        Friend Const Flag_FinalAlphaAtRender As Integer = 1 << 24 ' 0x01000000
        Friend Const Flag_Unallocated As Integer = 1 << 25 ' 0x02000000,
        Friend Const Flag_SkinnedMesh As Integer = 1 << 26 ' 0x04000000,  // Not implemented in P3DFsMaterialEdScene
        Friend Const Flag_AllowBloom As Integer = 1 << 27 ' 0x08000000
        Friend Const Flag_AllowEmissiveBloom As Integer = 1 << 28 ' 0x10000000
        Friend Const Flag_BlendDiffuseByDiffuseAlpha As Integer = 1 << 29 ' 0x20000000 // Not implemented in P3DFsMaterialEdScene
        Friend Const Flag_BlendDiffuseByInvSpecularAlpha As Integer = 1 << 30 ' 0x40000000 // Not implemented in P3DFsMaterialEdScene
        Friend Const Flag_PrelitVertices As Integer = 1 << 31 ' 0x80000000

        ''' <summary>
        ''' These bits belong to Flags2, not Flags. They reuse the same low bit values as the Flags
        ''' constants, so mixing the two sets gives wrong results.
        ''' </summary>
        Friend Const Flag2_BlendConstant As Integer = 1 << 0
        Friend Const Flag2_ForceWrap As Integer = 1 << 1
        Friend Const Flag2_ForceClamp As Integer = 1 << 2
        Friend Const Flag2_DoubleSided As Integer = 1 << 3
        Friend Const Flag2_EMode_AdditiveNightOnlyUserControlled As Integer = 1 << 4 ' Not implemented in P3DFsMaterialEdScene
        Friend Const Flag2_EMode_BlendUserControlled As Integer = 1 << 5 ' Not implemented in P3DFsMaterialEdScene
        Friend Const Flag2_EMode_Multiply As Integer = 1 << 6
        Friend Const Flag2_EMode_MultiplyUserControlled As Integer = 1 << 7
        Friend Const Flag2_EMode_Additive As Integer = 1 << 8
        Friend Const Flag2_EMode_AdditiveUserControlled As Integer = 1 << 9

        Friend Const EmissiveMode_Additive As String = "Additive"
        Friend Const EmissiveMode_Additive_NightOnly As String = "Additive-Night Only"
        Friend Const EmissiveMode_Additive_UserControlled As String = "Additive-UserControlled"
        Friend Const EmissiveMode_Additive_NightOnly_UserControlled As String = "Additive-Night Only-UserControlled"
        Friend Const EmissiveMode_Blend As String = "Blend"
        Friend Const EmissiveMode_Blend_UserControlled As String = "Blend-UserControlled"
        Friend Const EmissiveMode_Multiply As String = "Multiply"
        Friend Const EmissiveMode_Multiply_UserControlled As String = "Multiply-UserControlled"

        ''' <summary>
        ''' Blend indexes run from 1 to 9 and pair with the text constants below in the same order.
        ''' Change both together.
        ''' </summary>
        Friend Const Blend_Zero_Index As Integer = 1
        Friend Const Blend_One_Index As Integer = 2
        Friend Const Blend_SrcColor_Index As Integer = 3
        Friend Const Blend_InvSrcColor_Index As Integer = 4
        Friend Const Blend_SrcAlpha_Index As Integer = 5
        Friend Const Blend_InvSrcAlpha_Index As Integer = 6
        Friend Const Blend_DestAlpha_Index As Integer = 7
        Friend Const Blend_InvDestAlpha_Index As Integer = 8
        Friend Const Blend_DestColor_Index As Integer = 9
        Friend Const Blend_Zero As String = "Zero"
        Friend Const Blend_One As String = "One"
        Friend Const Blend_SrcColor As String = "srcColor"
        Friend Const Blend_InvSrcColor As String = "invSrcColor"
        Friend Const Blend_SrcAlpha As String = "srcAlpha"
        Friend Const Blend_InvSrcAlpha As String = "invSrcAlpha"
        Friend Const Blend_DestAlpha As String = "destAlpha"
        Friend Const Blend_InvDestAlpha As String = "invDestAlpha"
        Friend Const Blend_DestColor As String = "destColor"

        ''' <summary>
        ''' Alpha test indexes run from 1 to 8 and pair with the text constants below in the same
        ''' order.
        ''' </summary>
        Friend Const AlphaTest_Never_Index As Integer = 1
        Friend Const AlphaTest_Less_Index As Integer = 2
        Friend Const AlphaTest_Equal_Index As Integer = 3
        Friend Const AlphaTest_LessEqual_Index As Integer = 4
        Friend Const AlphaTest_Greater_Index As Integer = 5
        Friend Const AlphaTest_NotEqual_Index As Integer = 6
        Friend Const AlphaTest_GreaterEqual_Index As Integer = 7
        Friend Const AlphaTest_Always_Index As Integer = 8
        Friend Const AlphaTest_Never As String = "Never"
        Friend Const AlphaTest_Less As String = "Less Than"
        Friend Const AlphaTest_Equal As String = "Equal"
        Friend Const AlphaTest_LessEqual As String = "Less Than/Equal"
        Friend Const AlphaTest_Greater As String = "Greater"
        Friend Const AlphaTest_NotEqual As String = "Not Equal"
        Friend Const AlphaTest_GreaterEqual As String = "Greater/Equal"
        Friend Const AlphaTest_Always As String = "Always"

        Public Name As String                       '	        * Element name
        Public Flags As Integer                     '	        * Contains the material effect flags; See MaterialFlags: flags
        Public Flags2 As Integer                    '	        * Contains the material effect flags 2; see MaterialFlags: flags2
        Public RGBA_Diffuse As String               '	        - Not contained in MaterialDef.txt file (The RGBA_Diffuse bytes are loaded individually)
        Public RGBA_Specular As String              '	        - Not contained in MaterialDef.txt file (The RGBA_Specular bytes are loaded individually)

        Public Color_Diffuse_Red As Single          '         - Not serialized
        Public Color_Diffuse_Green As Single        '         - Not serialized
        Public Color_Diffuse_Blue As Single         '         - Not serialized
        Public Color_Diffuse_Alpha As Single        '         - Not serialized
        Public Color_Specular_Red As Single         '         - Not serialized
        Public Color_Specular_Green As Single       '         - Not serialized
        Public Color_Specular_Blue As Single        '         - Not serialized
        Public Color_Specular_Alpha As Single       '         - Not serialized

        Public SpecularPower As Single              '         * Used only if Flag_IsSpecular (E8) and Flag_HasDiffuseTexture (E9) are both set, otherwise = 0.
                                                    '           (2.0 => 128.0). Measure of the highlight hotspot's focus and brightness from a specular light source.
                                                    '           Only available under the Snow Flake dialog box

        Public Scale_Detail As Single               '	        * Scales effect that a material's Detail Map will have on its appearance (See PolygonDetailMapFlag)
        Public Scale_Bump As Single                 '	        * Scales effect that a material's Normal (Bump) Map will have on its appearance
        Public Scale_Reflection As Single           '	        * Scales effect that a material's Reflection Map will have on its appearance
        Public PrecipitationOffset As Single        '	        * Used only if material is set to precipitation offset
                                                    '           0.0 = no precipitation coverage
                                                    '           1.0 = full cepipitation coverage (snow, rain, etc.)
                                                    '           Only available under the Snow Flake dialog box
        Public Scale_SpecularMapPower As Single     '	        * Specular alpha intensity refers to the Material_Diffuse_Alpha channel of a diffuse texture,
                                                    '           essentially free of a scriptable flag, combining multiple effects:
                                                    '             - A specular contribution map or receiving specular contribution from the environment.
                                                    '             - Specular hotspot intensity.
                                                    '             - A gloss map (a map controlling glossiness or shininess, often arduous to define).
                                                    '             - Scales the strength of specular color within a diffuse texture.
        Public Specular_Bloom_Floor As Single      '             - Not Used; Specifies the threshold below which the blooming effect is turned off
        Public Scale_AmbientLight As Single         '             - Not Used; usually set to 1.0

        '                                            '           Only available under the Snow Flake dialog box

        Public Source_Blend As Integer              '	        Document File_Function (VB.Net): GetSourceBlendText() & SetSourceBlend()
        Public Destination_Blend As Integer         '	        Document File_Function (VB.Net): GetDestinationBlendText() & SetDestinationBlend()

        Public AlphaTest_Mode As Integer            '	        Document File_Function (VB.Net): GetAlphaTestMode(); a = SetAlphaTestMode()
        Public AlphaTest_Threshold As Single        '	        Document File_Function (VB.Net): GetAlphaTestThreshold(); a = SetAlphaTestThreshold()

        Public FinalAlphaMultiply As Single         '	        Document File_Function (VB.Net): GetFinalAlphaMultiply(); a = SetFinalAlphaMultiply()

        Public ZBias_Offset As Single               '	        Document File_Function (VB.Net): GetZBias() & SetZBias()

        ''' <summary>
        ''' Delegates to DeepCopy.
        ''' </summary>
        Friend Function Clone() As Material
            Dim oMaterial As Material

            oMaterial = DeepCopy(Me)
            Return oMaterial
        End Function

        ''' <summary>
        ''' Releases nothing itself. It only tells the garbage collector to skip finalization.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            System.GC.SuppressFinalize(Me)
        End Sub

    End Class
#End Region

End Module
