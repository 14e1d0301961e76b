// Stand-in for NReco.VideoConverter's live conversion: runs the ffmpeg program through FFMpegCore, reading a
// stream URL (or file) and writing the converted output into the caller's stream until stopped.
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using FFMpegCore;
using FFMpegCore.Pipes;

namespace NReco.VideoConverter
{
    /// <summary>Output options passed to ffmpeg.</summary>
    public class OutputSettings
    {
        public string VideoFrameSize;
        public int? VideoFrameRate;
        public string CustomOutputArgs;
    }

    /// <summary>Options of one conversion: the output options plus those for the input.</summary>
    public class ConvertSettings : OutputSettings
    {
        public string CustomInputArgs;
    }

    public class FFMpegConverter
    {
        /// <summary>Folder holding the ffmpeg program.</summary>
        public string FFMpegToolPath { get; set; } = "";
        public string FFMpegExeName { get; set; } = "ffmpeg";

        /// <summary>Prepares a conversion of a live input into outputStream; Start runs it.</summary>
        public ConvertLiveMediaTask ConvertLiveMedia(string inputSource, string inputFormat, Stream outputStream, string outputFormat, ConvertSettings settings)
        {
            settings = settings ?? new ConvertSettings();
            Action<FFMpegInputOptions> input = o =>
            {
                if (!string.IsNullOrEmpty(inputFormat)) o.ForceFormat(inputFormat);
                if (!string.IsNullOrWhiteSpace(settings.CustomInputArgs)) o.WithCustomArgument(settings.CustomInputArgs.Trim());
            };
            var args = inputSource.Contains("://")
                ? FFMpegArguments.FromUrlInput(new Uri(inputSource), input)
                : FFMpegArguments.FromFileInput(inputSource, false, input);
            var processor = args.OutputToPipe(new StreamPipeSink(outputStream), o =>
            {
                if (!string.IsNullOrEmpty(outputFormat)) o.ForceFormat(outputFormat);
                if (!string.IsNullOrEmpty(settings.VideoFrameSize)) o.WithCustomArgument("-s " + settings.VideoFrameSize);
                if (settings.VideoFrameRate.HasValue) o.WithCustomArgument("-r " + settings.VideoFrameRate.Value);
                if (!string.IsNullOrWhiteSpace(settings.CustomOutputArgs)) o.WithCustomArgument(settings.CustomOutputArgs.Trim());
            });
            var options = new FFOptions { BinaryFolder = FFMpegToolPath ?? "" };
            return new ConvertLiveMediaTask(processor, options);
        }
    }

    /// <summary>A running (or ready) live conversion.</summary>
    public class ConvertLiveMediaTask
    {
        private readonly FFMpegArgumentProcessor processor;
        private readonly FFOptions options;
        private readonly CancellationTokenSource cancel = new CancellationTokenSource();
        private Task<FFMpegResult> running;

        internal ConvertLiveMediaTask(FFMpegArgumentProcessor processor, FFOptions options)
        {
            this.processor = processor.CancellableThrough(cancel.Token);
            this.options = options;
        }

        /// <summary>Starts ffmpeg in the background.</summary>
        public void Start()
        {
            if (running != null) throw new InvalidOperationException("Already started.");
            running = processor.ProcessAsynchronously(true, options);
        }

        /// <summary>Stops ffmpeg; with forceStop it does not wait for it to end.</summary>
        public void _Stop(bool forceStop)
        {
            cancel.Cancel();
            if (forceStop || running == null) return;
            try { running.Wait(); } catch (AggregateException) { }
        }
    }
}
