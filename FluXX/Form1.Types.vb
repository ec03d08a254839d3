Imports System.ComponentModel
Imports System.Drawing.Imaging.ImageAttributes
Imports System.Text.RegularExpressions
Imports FluXX.Form1.RegFn
Imports FluXX.ImgOpp
Imports Krystalware.UploadHelper
Imports NetServ.Net.Json
Imports SExtractor.SExtractor
Imports SExtractor.SExtractor.StarExtractor
Imports ViewBox
Imports Regression.Regression

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'control class for collecting
    Private Class collectControl
        Public Property channel As Integer
        Public Property filename As String
        ''' <summary>
        ''' Only the channel is set here; filename stays Nothing until assigned.
        ''' </summary>
        Public Sub New(channel As Integer)
            Me.channel = channel
        End Sub
    End Class

    ''' <summary>
    ''' The members take the implicit values R = 0, G = 1 and B = 2.
    ''' </summary>
    Private Enum channels
        R
        G
        B
    End Enum

    'A companion class to the starClass.
    'It holds only variables that change.
    Public Class fStar
        'a refinement of the star coordinates with subpixel-resolution
        Public Property x As Double
        Public Property y As Double
        'catalog values when joining
        Public Property ra As Double
        Public Property ra_err As Double
        Public Property dec As Double
        Public Property dec_err As Double
        Public Property dist As Double
        'measured brightnesses in the catalog
        Public Property Rflux As Double
        Public Property Gflux As Double
        Public Property Bflux As Double
        'Cat brightness in RGB-color space.
        'We do not use R,G,B-values directly as these are distorted by
        'the strong R- and B-band magnitude cuts in the SDSS
        Public Property catRflux As Double
        Public Property catGflux As Double
        Public Property catBflux As Double
        'magnitudes from the original catalog
        Public Property Rmag As Double
        Public Property Gmag As Double
        Public Property Bmag As Double
        'true if the star is part of a control group and catalog getCatalogValues has
        'been executed
        Public Property catalogApplied As Boolean
        'data for the img and cat rating on screen
        Public Property quotesImg As Double() = New Double(1) {}
        Public Property quotesCat As Double() = New Double(1) {}
        Public Property quotesAccept As Boolean() = {True, True}
        'size of the halflight flux radius
        Public Property fluxRadius As Double
        'true if the detected star could be joined with a catalog entry
        Public Property joined As Boolean
        'the ID scheme being used in order to address the star without relying on
        'its position
        Public Property ID As String
        'all values of the star per channel.
        'this is data from the SExtractor (detected stars) but replaced by the
        'ApPhot if available when analyzing and adjusting aperture diameters
        Public Property xStar As star() = New star(2) {}
    End Class

    '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
    '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
    'holds the result of a regression together with its data pairs
    Public Class regressionAnalysis
        Public ReadOnly Property b As Double
        Public ReadOnly Property c As Double
        Public ReadOnly Property iterations As Integer
        Public ReadOnly Property regressionError As Double
        Public ReadOnly Property stdDev As Double
        Public ReadOnly Property x As Double()
        Public ReadOnly Property y As Double()

        ''' <summary>
        ''' The pair values are copied into arrays owned by this object, so later changes to the
        ''' list do not alter x and y.
        ''' </summary>
        Public Sub New(b As Double, c As Double, ByVal regressionPairs As List(Of Double()), _
                       iterations As Integer, regressionError As Double, stdDev As Double)
            _b = b
            _c = c
            _iterations = iterations
            _regressionError = regressionError
            _stdDev = stdDev
            ' Both arrays take their length from the pair count, so an empty list gives
            ' zero-length arrays and a list of Nothing throws here.
            ReDim _x(regressionPairs.Count - 1)
            ReDim _y(regressionPairs.Count - 1)
            For i As Integer = 0 To regressionPairs.Count - 1
                Dim regPair = regressionPairs(i)
                ' Writing through the read-only getters fills the backing arrays, because the
                ' getters hand out the same array objects. Element 0 of each pair is x and element
                ' 1 is y; a pair with fewer than two elements throws.
                x(i) = regPair(0)
                y(i) = regPair(1)
            Next
        End Sub
    End Class

End Class
