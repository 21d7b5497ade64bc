Namespace Instruments.Samples


    ''' <summary>
    '''   Holds the noise samples that are shared by the instruments.
    ''' </summary>
    '''   
    Public Class NoiseSamples

        ''' <summary>
        '''   The guitar noise sample, loaded from the embedded resources.
        ''' </summary>
        '''   
        Public Shared GuitarNoise As LazyWaveFile = New LazyWaveFile(My.Resources.Noise2, True)

    End Class


End Namespace
