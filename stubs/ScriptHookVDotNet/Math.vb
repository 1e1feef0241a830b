' Stand-in for GTA V and its script host ScriptHookVDotNet (v2 API): the vector of GTA.Math.
Namespace GTA.Math

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function DistanceTo(other As Vector3) As Single
            Return (other - Me).Length()
        End Function

        Public Function DistanceTo2D(other As Vector3) As Single
            Return New Vector3(other.X - X, other.Y - Y, 0).Length()
        End Function

        ''' <summary>
        ''' Length is Friend here, so a script cannot call it, while GTA.Math.Vector3 has a public
        ''' Length().
        ''' </summary>
        Friend Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(a As Vector3, factor As Single) As Vector3
            Return New Vector3(a.X * factor, a.Y * factor, a.Z * factor)
        End Operator

        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.#}, {1:0.#}, {2:0.#})", X, Y, Z)
        End Function
    End Structure

End Namespace
