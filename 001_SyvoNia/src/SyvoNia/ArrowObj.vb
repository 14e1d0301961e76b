Imports System.Drawing.Drawing2D
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Drawing

Namespace SyvoNia
''' <summary>
''' Represents a Line by inheriting from the Line class, adding a terminating arrowhead
''' </summary>
<Serializable()> _
Class ArrowObj
    Inherits LineObj
    Implements ICloneable, ISerializable

#Region " Properties"

    ''' <summary>
    ''' This is the length perpendicular to the Line Direction.  In points.
    ''' </summary>
    Private _size As Single
    ''' <summary>
    ''' Scaled by scaleFactor when drawn; the arrowhead base is two thirds of this wide.
    ''' </summary>
    Public Property Size() As Single
        Get
            Return _size
        End Get

        Set(ByVal value As Single)
            _size = value
        End Set
    End Property

    ''' <summary>
    ''' Taken from [Default] when the object is created, so changing [Default].IsArrowHead later
    ''' affects only new objects.
    ''' </summary>
    Private _isArrowHead As Boolean = [Default].IsArrowHead
    Public Property IsArrowHead() As Boolean
        Get
            Return _isArrowHead
        End Get

        Set(ByVal value As Boolean)
            _isArrowHead = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Structure that contains the default values for this class.
    ''' </summary>
    Structure [Default]
        ''' <summary>
        ''' The default size for new ArrowObj items (The height of the arrowhead, in points).
        ''' </summary>
        Public Shared Size As Single = 12.0!

        ''' <summary>
        ''' The default value for the <see cref="IsArrowHead" /> property.
        ''' </summary>
        Public Shared IsArrowHead As Boolean = True
    End Structure

#Region " Constructors "

    ''' <summary>
    ''' Constructor that specifies all of the properties for this <see cref="ArrowObj" /> object
    ''' </summary>
    Sub New(ByVal color As Color, ByVal size As Single, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        MyBase.New(color, x1, y1, x2, y2)
        Me._size = size
    End Sub

    ''' <summary>
    ''' Constructor that sets most properties to defaults (from the <see cref="[Default]" /> class)
    ''' </summary>
    Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        Me.New(LineBase.Default.Color, [Default].Size, x1, y1, x2, y2)
    End Sub

    ''' <summary>
    ''' A parameterless constructor that sets all properties to defaults (from the <see cref="[Default]" /> class) or ZOrder.Front
    ''' </summary>
    Sub New()
        Me.New(LineBase.Default.Color, [Default].Size, 0.0, 0.0, 1.0, 1.0)
    End Sub

    ''' <summary>
    ''' The Copy Constructor
    ''' </summary>
    ''' <param name="rhs">The Line object from which to copy</param>
    Sub New(ByVal rhs As ArrowObj)
        MyBase.New(rhs)
        _size = rhs.Size
        ' Size and IsArrowHead are plain values, so copying them is enough for this level to be
        ' independent.
        _isArrowHead = rhs.IsArrowHead
    End Sub

    ''' <summary>
    ''' Implement the <see cref="ICloneable" /> interface in a typesafe manner by just
    ''' calling the typed version of <see cref="Clone" />
    ''' </summary>
    ''' <returns>A deep copy of this object</returns>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' Typesafe, deep-copy clone method.
    ''' </summary>
    ''' <returns>A new, independent copy of this class</returns>
    Public Overloads Function Clone() As ArrowObj
        Return New ArrowObj(Me)
    End Function

#End Region

#Region " Serialization "

    ''' <summary>
    ''' Current schema value that enables us to know what is serialized so
    ''' we can perhaps someday handle different versions.
    ''' </summary>
    ''' <remarks>
    ''' History:<br></br>
    ''' 10 - Versions 2.x through 3.01 of ZedGraph <br></br>
    ''' 11 - Version 3.1 of ZedGraph <br></br>
    ''' </remarks>
    Public Const schema3 As Integer = 10

    ''' <summary>
    ''' Deserialization constructor.
    ''' </summary>
    ''' <param name="info">The serialization data.</param>
    ''' <param name="context">The source and destination of the serialized stream.</param>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        Dim sch As Integer = info.GetInt32("schema3")

        ' These key names must match the ones written in GetObjectData, or deserialization throws.
        _size = info.GetSingle("size")
        _isArrowHead = info.GetBoolean("isArrowHead")
    End Sub

    ''' <summary>
    ''' Populates a <see cref="SerializationInfo" /> instance with the data needed to serialize the target object
    ''' </summary>
    ''' <param name="info">A <see cref="SerializationInfo" /> instance that defines the serialized data</param>
    ''' <param name="context">A <see cref="StreamingContext" /> instance that contains the serialized data</param>
    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)

        info.AddValue("schema3", 11)
        info.AddValue("size", _size)
        info.AddValue("isArrowHead", _isArrowHead)
    End Sub
#End Region

    ''' <summary>
    ''' Draw the <see cref="ArrowObj" /> to the specified <see cref="Graphics" /> device at
    ''' the specified location.  This method assumes that <see cref="LineObj.[Select]" /> has been
    ''' called immediately prior to this method, so that the <see cref="LineObj.Location" /> points are
    ''' properly defined in pixel units.
    ''' </summary>
    ''' <param name="g">A graphic device object to be drawn into.  This is normally e.Graphics from the
    ''' PaintEventArgs argument to the Paint() method.</param>
    ''' <param name="pane">The <see cref="PaneBase" /> instance to which this symbol belongs</param>
    ''' <param name="scaleFactor">The scaling factor to be used, relative to the nominal 96 dpi coordinates.  Use
    ''' <see cref="PaneBase.CalcScaleFactor" /> to calculate the scale factor.</param>
    ''' <seealso cref="LineObj.[Select]" />
    Public Overrides Sub Draw(ByVal g As Graphics, ByVal pane As PaneBase, ByVal scaleFactor As Single)
        Dim pixPointS As PointF = Me.Location.TransformTopLeft(pane)
        Dim pixPointE As PointF = Me.Location.TransformBottomRight(pane)

        ' When either end falls outside these pixel limits, nothing is drawn and the transform is
        ' left untouched.
        If pixPointS.X > -10000.0F AndAlso pixPointS.X < 100000.0F AndAlso _
            pixPointS.Y > -100000.0F AndAlso pixPointS.Y < 100000.0F AndAlso _
            pixPointE.X > -10000.0F AndAlso pixPointE.X < 100000.0F AndAlso _
            pixPointE.Y > -100000.0F AndAlso pixPointE.Y < 100000.0F Then

            ' Size is in points at 96 dpi; scaleFactor converts it to the current output.
            Dim arrowSize As Single = _size * scaleFactor
            ' Atan2 gets the vertical difference first, so the angle is measured from the +X axis.
            ' With Y growing downward, positive angles turn clockwise. Example: start (0,0) and
            ' end (10,10) give 45 degrees and a length of about 14.14.
            Dim dx As Double = pixPointE.Y - pixPointS.Y
            Dim dy As Double = pixPointE.X - pixPointS.X
            'Angle of Line
            Dim angle As Single = CType(System.Math.Atan2(dx, dy), Single) * 180.0F / CType(System.Math.PI, Single)
            'Length of arrow (hypotenuse)
            Dim len As Single = CType(System.Math.Sqrt(dx * dx + dy * dy), Single)
            ' The transform is saved here and restored at the end so the translation and rotation
            ' do not carry into later drawing.
            Dim tmatrix As Matrix = g.Transform
            g.TranslateTransform(pixPointS.X, pixPointS.Y)
            ' After these two calls the arrow lies along the +X axis starting at the origin, which
            ' is why every point below uses Y = 0 or plus or minus width.
            g.RotateTransform(angle)

            ' Draw the line portion of the arrow
            Using pen As System.Drawing.Pen = _line.GetPen(pane, scaleFactor)
                If Me._isArrowHead Then
                    ' The shaft runs one pixel past the arrowhead base so no gap shows between
                    ' them. Example: len 100 and arrowSize 12 end the shaft at 89, with the base
                    ' at 88 and the tip at 100.
                    g.DrawLine(pen, 0.0F, 0F, len - arrowSize + 1, 0F)

                    ' Draw the arrow
                    Dim pts(3) As PointF
                    ' Half the base width: arrowSize 12 puts the base corners at Y = 4 and Y = -4.
                    Dim width As Single = arrowSize / 3
                    pts(0).X = len
                    pts(0).Y = 0
                    pts(1).X = len - arrowSize
                    pts(1).Y = width
                    pts(2).X = len - arrowSize
                    pts(2).Y = -width
                    ' Repeats the tip to close the triangle.
                    pts(3) = pts(0)

                    ' Filled with the line color so the head matches the shaft.
                    Using brush As New SolidBrush(_line.Color)
                        g.FillPolygon(brush, pts)
                    End Using
                Else
                    g.DrawLine(pen, 0.0F, 0F, len, 0F)
                End If
            End Using
            g.Transform = tmatrix
        End If
    End Sub

End Class

End Namespace
