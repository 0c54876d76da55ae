/*
 * Plays audio files through NAudio on one long-running background task. PlaySound only records the
 * requested path in a shared field; the task polls that field every 100 ms, stops the current
 * playback, opens the file, starts it and then clears the request. Disposing cancels the polling
 * loop and releases the output device and the last opened reader.
 */
using NAudio.Wave;

using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

using TradingPlatform.BusinessLayer;

namespace WPFCreator;

internal sealed class SoundSystem : IDisposable
{
    private readonly WaveOutEvent soundPlayerDevice;
    /// <summary>
    /// Pending request shared between callers and the loop; a second PlaySound before the loop
    /// picks up the first replaces it, so only the latest path is played.
    /// </summary>
    private string soundToPlay;
    private AudioFileReader audioFile;
    private readonly object syncObject;
    private readonly CancellationTokenSource cancelationSource;

    public SoundSystem()
    {
        soundPlayerDevice = new WaveOutEvent();
        syncObject = new object();
        cancelationSource = new CancellationTokenSource();
        var cancelToken = cancelationSource.Token;
        // LongRunning asks for a dedicated thread, because the loop sleeps and does not return
        // until the token is cancelled.
        Task
            .Factory
            .StartNew
                (
                    () => SoundTaskProc(cancelToken),
                    cancelToken,
                    TaskCreationOptions.LongRunning,
                    TaskScheduler.Default
                );
    }

    public void PlaySound(string filepath)
    {
        // Null or empty paths are ignored, so they never interrupt a sound that is already
        // playing.
        if (string.IsNullOrEmpty(filepath))
            return;

        soundToPlay = filepath;
    }

    private void SoundTaskProc(CancellationToken token)
    {
        while (!token.IsCancellationRequested)
        {
            try
            {
                if (!string.IsNullOrEmpty(soundToPlay))
                {
                    lock (syncObject)
                    {
                        try
                        {
                            // Playback stops even when the file does not exist, so a missing path
                            // silences the current sound without starting a new one.
                            soundPlayerDevice.Stop();
                            if (File.Exists(soundToPlay))
                            {
                                // The previous reader is disposed only after the device has been
                                // stopped and before the new one is attached.
                                audioFile?.Dispose();
                                audioFile = new AudioFileReader(soundToPlay);

                                soundPlayerDevice.Init(audioFile);
                                soundPlayerDevice.Play();
                            }
                        }
                        catch (Exception ex)
                        {
                            Core.Instance.Loggers.Log(ex);
                        }
                        finally
                        {
                            // Cleared in finally, so a file that fails to open or play is tried
                            // once and not again on every pass.
                            soundToPlay = null;
                        }
                    }
                }
                Thread.Sleep(100);
            }
            catch (Exception ex)
            {
                // Exceptions are logged and the loop continues, so one failure does not end
                // playback for the life of the object.
                Core.Instance.Loggers.Log(ex);
            }
        }
    }

    public void Dispose()
    {
        // Cancel ends the loop only at its next token check, after the current sleep finishes.
        cancelationSource.Cancel();
        soundPlayerDevice?.Dispose();
        audioFile?.Dispose();
    }
}
