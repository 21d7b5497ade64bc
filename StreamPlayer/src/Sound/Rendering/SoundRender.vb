' Support types for recording audio into a stream and describing it as contiguous blocks.
' SoundRenderer appends samples to its BufferStream and keeps a BlockList whose blocks are laid
' end to end from position 0. Renderable is the base for anything that can be rendered; its two
' flags together give its RenderState.
Namespace Sound.Rendering

    Public Class SoundRenderer
        Public Stream As New Data.BufferStream(1024)
        Public Blocks As BlockList
        Public Sub New()
            Blocks = New BlockList()
        End Sub

        Public Sub AddDataAtNext(ByVal Data() As Short)
            Stream.Write(Data)
        End Sub

        ''' <summary>
        ''' A half-open span of samples, [Position, Position + DataLen).
        ''' </summary>
        Public Structure Block

            Public Position As Integer
            Public DataLen As Integer

            Public Sub New(ByVal PlayingPosition As Integer, ByVal DataLen As Integer)
                Position = PlayingPosition
                Me.DataLen = DataLen
            End Sub

            Public Function IsInside(ByVal Position As Integer) As Boolean

                ' E.g. Position 100 and DataLen 50 contain 100 through 149; 150 belongs to the
                ' next block.
                If Position < Me.Position OrElse Position >= Me.Position + DataLen Then
                    Return False
                End If

                Return True

            End Function

        End Structure

        Public Class BlockList
            Public Blocks As New List(Of Block)

            Public Sub Add(ByVal Block As Block)
                Blocks.Add(Block)

            End Sub

            ''' <summary>
            ''' The new block starts where the existing ones end, assuming they are contiguous from
            ''' 0: lengths 100 and 50 put it at 150.
            ''' </summary>
            Public Sub AddBlockAtNext(ByVal Size As Integer)

                Dim Pos As Integer = 0

                For b As Integer = 0 To Blocks.Count - 1
                    Pos += Blocks(b).DataLen
                Next

                Add(New Block(Pos, Size))

            End Sub

            ''' <summary>
            ''' Returns the remainder of the first block containing Position, e.g. block (150, 50)
            ''' and position 170 give (170, 30). If no block contains it, the function falls through
            ''' and returns a default Block with Position and DataLen 0.
            ''' </summary>
            Public Function GetAtPos(ByVal Position As Integer) As Block

                For b As Integer = 0 To Blocks.Count - 1

                    If Blocks(b).IsInside(Position) Then
                        Return New Block(Position, Blocks(b).DataLen - (Position - Blocks(b).Position))
                    End If

                Next

            End Function


        End Class

    End Class

    Public MustInherit Class Renderable
        Public MustOverride ReadOnly Property RenderPosition() As Double
        Public MustOverride ReadOnly Property RenderDuration() As Double
        Public Property HasRendered() As Boolean
            Get
                Return _HasRendered
            End Get
            Set(ByVal value As Boolean)
                _HasRendered = value
            End Set
        End Property
        Public Property IsRenderPlaying() As Boolean
            Get
                Return _IsRenderPlaying
            End Get
            Set(ByVal value As Boolean)
                _IsRenderPlaying = value
            End Set
        End Property
        ''' <summary>
        ''' HasRendered selects Rendered or PlayingRendered, otherwise None or PlayingSynth;
        ''' IsRenderPlaying decides between each pair.
        ''' </summary>
        Public ReadOnly Property RenderState() As RenderableState
            Get
                If HasRendered Then
                    If IsRenderPlaying Then
                        Return RenderableState.PlayingRendered
                    Else
                        Return RenderableState.Rendered
                    End If
                Else
                    If IsRenderPlaying Then
                        Return RenderableState.PlayingSynth
                    Else
                        Return RenderableState.None
                    End If
                End If

            End Get
        End Property
        Public Property RenderStream() As Data.BufferStream
            Get
                Return _RenderStream
            End Get
            Set(ByVal value As Data.BufferStream)
                _RenderStream = value
            End Set
        End Property

        Private _HasRendered As Boolean
        Private _IsRenderPlaying As Boolean
        Private _RenderStream As Data.BufferStream

    End Class

End Namespace
