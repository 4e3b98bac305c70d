' Loads images embedded as manifest resources and puts them on the Windows clipboard as bitmaps.
' Each clipboard method asks a loader for a named resource and wraps the result in a DataObject
' under the Bitmap format. It hands that object to the clipboard and returns True only when an
' image was loaded. The two loaders follow the same path: find the calling assembly, open the
' resource stream, build the image and close the stream. They yield Nothing when no resource is
' found or any step throws.
Imports System
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Extensibility
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core
Imports System.Reflection
Imports System.Web.Services
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.IO
Imports System.ComponentModel
Imports System.Drawing
Imports stdole
Imports System.Web

Imports Microsoft.VisualBasic

Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2

    ''' <summary>
    ''' The icon is converted to a bitmap so that clipboard readers see the same Bitmap format as
    ''' the star image. A False result means GetIcon returned Nothing and the clipboard was not
    ''' touched.
    ''' </summary>
    Private Function S_CopyIconToClipboard() As Boolean
        Dim dao As New System.Windows.Forms.DataObject()
        Dim anicon As Icon = GetIcon("Aldalix.favicon.ico")
        If Not (anicon Is Nothing) Then
            dao.SetData(DataFormats.Bitmap, anicon.ToBitmap)
            ' Clipboard.SetDataObject throws ThreadStateException unless the calling thread is in
            ' a single-threaded apartment.
            Clipboard.SetDataObject(dao)
            Return True
        Else
            Return False
        End If
    End Function

    Private Function S_CopyBmpToClipboard() As Boolean


        Dim output As Boolean
        Dim dao As New System.Windows.Forms.DataObject()
        debug("getting bitmap for star")
        Dim bitmap As Bitmap = GetBitmap("Aldalix.star.bmp")
        If Not (bitmap Is Nothing) Then
            debug("got bitmap")
            dao.SetData(DataFormats.Bitmap, bitmap)
            debug("put the bitmap into a data object")
            Clipboard.SetDataObject(dao)
            debug("copied data object to the clipboard")
            output = True
        Else
            MessageBox("error loading bmp")
            ' On this path the clipboard keeps its previous contents.
            output = False
        End If

        debug("finished copying bitmap to the clipboard")
        Return output

    End Function

    ''' <summary>
    ''' Resource names are namespace-qualified, as in "Aldalix.star.bmp". The result is Nothing
    ''' when the resource is absent or loading throws, because those paths reach End Function
    ''' without a Return.
    ''' </summary>
    Private Function GetBitmap(ByVal strIdentifier As String) As Bitmap
        Try
            ' The resource is looked up in the assembly of the method that called GetBitmap, and
            ' manifest resource names are matched case-sensitively.
            Dim assy As Assembly = System.Reflection.Assembly.GetCallingAssembly
            If Not (assy Is Nothing) Then
                Dim stm As Stream = assy.GetManifestResourceStream(strIdentifier)
                If Not (stm Is Nothing) Then
                    Dim sr As StreamReader = New StreamReader(stm)
                    ' A bitmap read from a stream needs that stream while it lives, so a copy
                    ' is kept and the stream closed.
                    Dim bitmap As New System.Drawing.Bitmap(New System.Drawing.Bitmap(sr.BaseStream))
                    sr.Close()
                    Return bitmap
                End If
            End If
        Catch e As System.Exception
            ' After the message, control falls through to End Function, so the caller still
            ' receives Nothing.
            MessageBox(e.ToString & vbCrLf & vbCrLf & e.StackTrace)
        End Try
    End Function

    Private Function GetIcon(ByVal strIdentifier As String) As Icon
        Try
            Dim assy As Assembly = System.Reflection.Assembly.GetCallingAssembly
            If Not (assy Is Nothing) Then
                Dim stm As Stream = assy.GetManifestResourceStream(strIdentifier)
                If Not (stm Is Nothing) Then
                    Dim sr As StreamReader = New StreamReader(stm)
                    ' Unlike GetBitmap, this returns the icon directly, with no copy made before
                    ' the reader closes the stream.
                    Dim icon As New System.Drawing.Icon(sr.BaseStream)
                    sr.Close()
                    Return icon
                End If
            End If
        Catch e As System.Exception
            MessageBox(e.ToString & vbCrLf & vbCrLf & e.StackTrace)
        End Try
    End Function


End Class 'Connect
