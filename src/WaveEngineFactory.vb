''' <summary>
''' Selects and constructs the wave engine. When the GPU is requested, the OpenCL backend is tried first;
''' if it is unavailable (missing driver, unsupported GPU), it falls back to the CPU engine instead of aborting.
''' </summary>
Friend NotInheritable Class WaveEngineFactory

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates the engine for the given scene and simulation settings. The note
    ''' describes the backend choice.
    ''' </summary>
    Public Shared Function Create(scene As SceneData, settings As SimulationSettings,
                                  sourceAmplitude As Double, trackIntensity As Boolean,
                                  ByRef note As String,
                                  Optional objectSources As List(Of SourceElement) = Nothing) As IWaveEngine
        ' Cleared first so that a clean GPU start, or no GPU request, leaves the note empty.
        note = ""
        If settings.UseGpu Then
            Dim gpuReason As String = ""
            Dim gpu As GpuWaveSimulator = Nothing
            Try
                gpu = GpuWaveSimulator.TryCreate(scene, settings.SourceFrequencyScale,
                    sourceAmplitude, trackIntensity, settings.Use4thOrderLaplacian,
                    settings.TimeDecayFactor, settings.IntensityScale, gpuReason,
                    objectSources)
            Catch ex As DllNotFoundException
                ' These exceptions come from loading the native OpenCL library and are mapped
                ' to readable reasons.
                gpuReason = "no OpenCL driver (OpenCL.dll) found; install the driver of the graphics card"
            Catch ex As BadImageFormatException
                gpuReason = "the OpenCL driver does not match this 32/64-bit program"
            Catch ex As EntryPointNotFoundException
                gpuReason = "the OpenCL driver is incomplete"
            Catch ex As Exception
                ' Any other failure also falls back to the CPU instead of propagating.
                gpuReason = ex.Message
            End Try
            If gpu IsNot Nothing Then
                ' TryCreate leaves the reason empty when it returns a simulator; a reason set
                ' anyway would only be reported and the GPU engine kept.
                If gpuReason.Length > 0 Then
                    note = "the first choice failed - " & gpuReason
                End If
                Return gpu
            End If
            ' Reached when TryCreate threw or returned Nothing.
            note = "GPU not used: " & gpuReason
        End If
        Return New WaveSimulator(scene, settings.SourceFrequencyScale, sourceAmplitude,
            trackIntensity, settings.Use4thOrderLaplacian, settings.TimeDecayFactor,
            settings.IntensityScale, objectSources)
    End Function

End Class
