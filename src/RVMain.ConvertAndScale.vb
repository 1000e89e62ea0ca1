' Prepares FreeImage bitmaps for display on the main form. One routine converts an arbitrary
' FreeImage image into a standard bitmap of at most 32 bits per pixel. The other resizes a bitmap
' to fit a height and width while keeping its aspect ratio. Both take a FIBITMAP handle and may
' return a different handle, so callers must keep the returned value instead of the one they
' passed in.
Option Strict On
Option Explicit On
Option Infer Off
Imports System
Imports System.Drawing
Imports FreeImageAPI

Partial Public Class RVMain
    Inherits Form

#Region "Private Functions"

    ''' <summary>
    ''' Images of unknown type are unloaded at once. Other non-bitmap types are converted to 24
    ''' bits, or to 32 bits when transparent. A second pass and a final type conversion follow, and
    ''' anything still unusable is unloaded.
    ''' </summary>
    Private Function MakeFreeImageBitmapCompatible(ByVal Fimage As FreeImageAPI.FIBITMAP) As FreeImageAPI.FIBITMAP

        Try
            If Fimage.IsNull = False Then
                Dim ColDepth As FREE_IMAGE_COLOR_DEPTH
                If FreeImage.GetImageType(Fimage) = FREE_IMAGE_TYPE.FIT_UNKNOWN Then
                    FreeImage.UnloadEx(Fimage)
                    Return Fimage
                End If

                ' VB evaluates the comparisons left to right, so this reads as (type = FIT_BITMAP)
                ' = False, which is true for any non-bitmap type.
                If FreeImage.GetImageType(Fimage) = FREE_IMAGE_TYPE.FIT_BITMAP = False Then
                    ' Transparent images go to 32 bits so the alpha channel survives the
                    ' conversion.
                    If FreeImage.IsTransparent(Fimage) = False Then
                        ColDepth = FREE_IMAGE_COLOR_DEPTH.FICD_24_BPP
                        Dim Converted As FreeImageAPI.FIBITMAP = FreeImage.ConvertColorDepth(Fimage, ColDepth, True)
                        Fimage = FreeImage.ConvertTo24Bits(Converted)
                        FreeImage.Unload(Converted)
                    Else
                        ColDepth = FREE_IMAGE_COLOR_DEPTH.FICD_32_BPP
                        Dim Converted As FreeImageAPI.FIBITMAP = FreeImage.ConvertColorDepth(Fimage, ColDepth, True)
                        Fimage = FreeImage.ConvertTo32Bits(Converted)
                        FreeImage.Unload(Converted)
                    End If
                End If

                ' Or does not short-circuit, so both the depth and the type are checked on the
                ' already converted image.
                If CUInt(FreeImage.GetBPP(Fimage)) > 32 Or FreeImage.GetImageType(Fimage) = FREE_IMAGE_TYPE.FIT_BITMAP = False Then
                    ColDepth = FREE_IMAGE_COLOR_DEPTH.FICD_24_BPP
                    Dim Converted As FreeImageAPI.FIBITMAP = FreeImage.ConvertColorDepth(Fimage, ColDepth, True)
                    Fimage = FreeImage.ConvertTo24Bits(Converted)
                    FreeImage.Unload(Converted)
                End If

                If FreeImage.GetImageType(Fimage) <> FREE_IMAGE_TYPE.FIT_BITMAP Then
                    ' The final argument asks FreeImage to scale sample values linearly while
                    ' changing the type.
                    Fimage = FreeImage.ConvertToType(Fimage, FREE_IMAGE_TYPE.FIT_BITMAP, True)
                End If

                ' If the image still exceeds 32 bpp or is not FIT_BITMAP, it is unloaded so the
                ' caller receives a null handle.
                If CUInt(FreeImage.GetBPP(Fimage)) > 32 Or FreeImage.GetImageType(Fimage) = FREE_IMAGE_TYPE.FIT_BITMAP = False Then
                    FreeImage.UnloadEx(Fimage)
                End If

                If Fimage.IsNull Then
                End If
            End If


        Catch ex As Exception
            FreeImage.UnloadEx(Fimage)
        End Try
        Return Fimage
    End Function

    ''' <summary>
    ''' The height limit comes before the width limit in the parameter list.
    ''' </summary>
    Private Function ReScaleFreeImage(ByVal Fimage As FreeImageAPI.FIBITMAP, ByVal maxHeight As Integer, ByVal maxWidth As Integer, Optional ByVal ZoomToFit As Boolean = False) As FreeImageAPI.FIBITMAP

        Try
            If Fimage.IsNull = False Then
                Dim Width As Integer = CInt(FreeImage.GetWidth(Fimage))
                Dim Height As Integer = CInt(FreeImage.GetHeight(Fimage))
                Dim ResampleFilter As FREE_IMAGE_FILTER
                Dim ReScaleFactor As Single
                Dim ImgScaling As Integer

                'do we need to do somehting at all ?
                If Width = maxWidth And Height <= maxHeight Then
                    Return Fimage
                End If
                If Height = maxHeight And Width <= maxWidth Then
                    Return Fimage
                End If

                'resample to ScreenSize
                Dim HeightReduction As Single = CSng(maxHeight) / CSng(Height)
                Dim WidthReduction As Single = CSng(maxWidth) / CSng(Width)
                ' The smaller ratio is the binding one. For example, 4000x3000 fitted to 1920x1080
                ' gives 0.36 against 0.48, so 0.36 is used and the target becomes 1440x1080.
                If HeightReduction < WidthReduction Then
                    ReScaleFactor = HeightReduction
                Else
                    ReScaleFactor = WidthReduction
                End If
                maxWidth = CInt(Width * ReScaleFactor)
                maxHeight = CInt(Height * ReScaleFactor)

                'pick filter and scaling
                ImgScaling = 1
                If Width >= 1 And Height >= 1 And maxWidth >= 1 And maxHeight >= 1 Then
                    ' Each side is compared through the square root of its area. In the example,
                    ' sqrt(1440*1080) rounds up to 1248 and sqrt(4000*3000) rounds up to 3465.
                    Dim RectImgScalingFactor As Integer = CInt(Math.Ceiling(Math.Sqrt(maxWidth * maxHeight) * 1))
                    Dim RectOImgScalingFactor As Integer = CInt(Math.Ceiling(Math.Sqrt(Width * Height) * 1))

                    If RectImgScalingFactor > RectOImgScalingFactor Then
                        If ZoomToFit = True Then
                            ImgScaling = CInt(Math.Ceiling(RectImgScalingFactor / RectOImgScalingFactor * 1) - 1)
                        End If
                    ElseIf RectOImgScalingFactor > RectImgScalingFactor Then
                        ' 3465/1248 is about 2.78, which rounds up to 3; minus 1 gives 2, and that
                        ' selects bicubic.
                        ImgScaling = CInt(Math.Ceiling(RectOImgScalingFactor / RectImgScalingFactor * 1) - 1)
                    End If
                End If
                ' Enlargement ratios count only when ZoomToFit is set; otherwise ImgScaling stays
                ' 1 and Catmull-Rom is used.
                If ImgScaling >= 2 Then
                    ResampleFilter = FREE_IMAGE_FILTER.FILTER_BICUBIC
                Else
                    ResampleFilter = FREE_IMAGE_FILTER.FILTER_CATMULLROM
                End If

                ' ZoomToFit always resamples, enlarging small images as well; without it, only
                ' images larger in area than the target are shrunk.
                If ZoomToFit Then
                    Dim Scaled As FIBITMAP = FreeImage.Rescale(Fimage, maxWidth, maxHeight, ResampleFilter)
                    FreeImage.UnloadEx(Fimage)
                    ' The input image and the rescaled copy are both released, leaving only the
                    ' clone to be returned.
                    Fimage = FreeImage.Clone(Scaled)
                    FreeImage.UnloadEx(Scaled)
                ElseIf Width * Height > maxWidth * maxHeight Then
                    Dim Scaled As FIBITMAP = FreeImage.Rescale(Fimage, maxWidth, maxHeight, ResampleFilter)
                    FreeImage.UnloadEx(Fimage)
                    Fimage = FreeImage.Clone(Scaled)
                    FreeImage.UnloadEx(Scaled)
                End If
            End If


        Catch ex As Exception
            ' SetNull only clears the local handle without unloading it, so after an error the
            ' caller gets a null result.
            Fimage.SetNull()
        End Try
        If Fimage.IsNull Then

        End If
        Return Fimage
    End Function

#End Region


End Class
