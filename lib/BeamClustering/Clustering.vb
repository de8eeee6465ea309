' Groups matrix rows by k-means. Cluster seeds K centers with SeedCenters, then alternates two
' steps: it assigns every row to its nearest center and moves each center to the mean of its rows.
' This repeats until no label changes or 300 rounds pass. Distance2, the squared Euclidean
' distance, drives both the seeding and the assignment. A fixed random seed makes results
' repeatable unless Randomize is set.
Namespace Global.BeamClustering

    ''' <summary>
    ''' k-means clustering of the rows of a matrix (one row per member, one column per feature),
    ''' with k-means++ seeding.
    ''' </summary>
    Public Class Clustering

        Private Const MaxIterations As Integer = 300

        ''' <summary>
        ''' Returns, for each row, the cluster (0 to NumberOfClusters - 1) it belongs to. Without
        ''' Randomize the seeding is the same on every run, so equal data give equal clusters.
        ''' </summary>
        Public Function Cluster(ByVal Data As Double(,), ByVal NumberOfClusters As Integer, ByVal Randomize As Boolean) As Integer()
            Dim RowsNr As Integer = Data.GetLength(0)
            Dim ColsNr As Integer = Data.GetLength(1)
            Dim Labels(RowsNr - 1) As Integer
            ' Empty input returns an empty array, and one or fewer clusters put every row in
            ' cluster 0.
            If RowsNr = 0 OrElse NumberOfClusters <= 1 Then Return Labels
            ' More clusters than rows are cut to one per row, so 5 asked for 3 rows gives K = 3.
            Dim K As Integer = Math.Min(NumberOfClusters, RowsNr)
            Dim Rnd As Random = If(Randomize, New Random(), New Random(0))

            Dim Centers(K - 1, ColsNr - 1) As Double
            SeedCenters(Data, Centers, K, Rnd)

            For r As Integer = 0 To RowsNr - 1
                ' No center index matches -1, so the first pass always counts as a change and the
                ' centers are recomputed at least once.
                Labels(r) = -1
            Next
            For Iteration As Integer = 1 To MaxIterations
                Dim Changed As Boolean = False
                For r As Integer = 0 To RowsNr - 1
                    Dim Nearest As Integer = 0
                    Dim NearestDistance As Double = Double.MaxValue
                    For c As Integer = 0 To K - 1
                        Dim d As Double = Distance2(Data, r, Centers, c)
                        ' Strict less-than keeps the lowest center index on ties.
                        If d < NearestDistance Then
                            NearestDistance = d
                            Nearest = c
                        End If
                    Next
                    If Labels(r) <> Nearest Then
                        Labels(r) = Nearest
                        Changed = True
                    End If
                Next
                ' Labels stopped changing, so the centers from the previous round already match
                ' them.
                If Not Changed Then Exit For

                Dim Counts(K - 1) As Integer
                Dim Sums(K - 1, ColsNr - 1) As Double
                For r As Integer = 0 To RowsNr - 1
                    Counts(Labels(r)) += 1
                    For j As Integer = 0 To ColsNr - 1
                        Sums(Labels(r), j) += Data(r, j)
                    Next
                Next
                For c As Integer = 0 To K - 1
                    If Counts(c) > 0 Then
                        For j As Integer = 0 To ColsNr - 1
                            Centers(c, j) = Sums(c, j) / Counts(c)
                        Next
                    Else
                        ' An empty cluster restarts at the row farthest from its own center.
                        Dim Farthest As Integer = 0
                        Dim FarthestDistance As Double = -1
                        For r As Integer = 0 To RowsNr - 1
                            ' Distance is measured to each row's assigned center as it stands now;
                            ' centers with lower indexes may already have moved this round.
                            Dim d As Double = Distance2(Data, r, Centers, Labels(r))
                            If d > FarthestDistance Then
                                FarthestDistance = d
                                Farthest = r
                            End If
                        Next
                        For j As Integer = 0 To ColsNr - 1
                            Centers(c, j) = Data(Farthest, j)
                        Next
                    End If
                Next
            Next
            Return Labels
        End Function

        ''' <summary>k-means++: each next center is drawn with probability proportional to the squared distance to the nearest center chosen.</summary>
        Private Shared Sub SeedCenters(ByVal Data As Double(,), ByVal Centers As Double(,), ByVal K As Integer, ByVal Rnd As Random)
            Dim RowsNr As Integer = Data.GetLength(0)
            Dim ColsNr As Integer = Data.GetLength(1)
            ' Any row may be the first center, each with equal chance.
            Dim First As Integer = Rnd.Next(RowsNr)
            For j As Integer = 0 To ColsNr - 1
                Centers(0, j) = Data(First, j)
            Next
            ' Nearest holds, per row, the squared distance to the closest center chosen so far;
            ' rows already chosen are at 0.
            Dim Nearest(RowsNr - 1) As Double
            For r As Integer = 0 To RowsNr - 1
                Nearest(r) = Distance2(Data, r, Centers, 0)
            Next
            For c As Integer = 1 To K - 1
                Dim Total As Double = Nearest.Sum()
                Dim Chosen As Integer = RowsNr - 1
                If Total > 0 Then
                    Dim Target As Double = Rnd.NextDouble() * Total
                    Dim Running As Double = 0
                    For r As Integer = 0 To RowsNr - 1
                        Running += Nearest(r)
                        ' Requiring a positive distance skips rows that sit on a chosen center.
                        ' Example: Nearest = {0, 1, 4} gives Total 5, and a draw of 0.6 gives
                        ' Target 3. The running sum reaches 1 at row 1 and 5 at row 2, so row 2 is
                        ' chosen.
                        If Running >= Target AndAlso Nearest(r) > 0 Then
                            Chosen = r
                            Exit For
                        End If
                    Next
                Else
                    ' All rows coincide with chosen centers, so any row serves and the new center
                    ' duplicates an existing one.
                    Chosen = Rnd.Next(RowsNr)
                End If
                For j As Integer = 0 To ColsNr - 1
                    Centers(c, j) = Data(Chosen, j)
                Next
                For r As Integer = 0 To RowsNr - 1
                    Nearest(r) = Math.Min(Nearest(r), Distance2(Data, r, Centers, c))
                Next
            Next
        End Sub

        Private Shared Function Distance2(ByVal Data As Double(,), ByVal Row As Integer, ByVal Centers As Double(,), ByVal Center As Integer) As Double
            Dim Sum As Double = 0
            For j As Integer = 0 To Data.GetLength(1) - 1
                Dim d As Double = Data(Row, j) - Centers(Center, j)
                Sum += d * d
            Next
            Return Sum
        End Function
    End Class

End Namespace
