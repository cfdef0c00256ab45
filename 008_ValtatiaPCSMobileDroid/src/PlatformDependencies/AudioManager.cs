/*
 * Plays one of three packaged WAV assets, registered as the Xamarin.Forms implementation of
 * IAudioManager. Each Emit method builds its own MediaPlayer, loads the asset through a file
 * descriptor, prepares it synchronously and starts it, so overlapping calls play on separate
 * players.
 */
using Android.Media;
using Valtatia.PCS.Mobile.Interfaces;
using Application = Android.App.Application;

[assembly: Xamarin.Forms.Dependency(typeof(Valtatia.PCS.Mobile.Droid.PlatformDependencies.AudioManager))]

namespace Valtatia.PCS.Mobile.Droid.PlatformDependencies
{
    public class AudioManager : IAudioManager
    {
        public void EmitSuccess()
        {
            var player = new MediaPlayer();
            var fd = Application.Context.Assets.OpenFd("Success.wav");
            player.Reset();
            player.SetDataSource(fd);
            // The descriptor is closed only after SetDataSource has been given it.
            fd.Close();
            player.Prepare();
            // Attaching the handler before Start means each player releases itself once its clip
            // ends.
            player.Completion += (sender, e) => player.Release();
            player.Start();
        }

        public void EmitFailure()
        {
            var player = new MediaPlayer();
            var fd = Application.Context.Assets.OpenFd("Failure.wav");
            player.Reset();
            player.SetDataSource(fd);
            fd.Close();
            player.Prepare();
            player.Completion += (sender, e) => player.Release();
            player.Start();
        }

        public void EmitAlert()
        {
            var player = new MediaPlayer();
            var fd = Application.Context.Assets.OpenFd("Alert.wav");
            player.Reset();
            player.SetDataSource(fd);
            fd.Close();
            player.Prepare();
            player.Completion += (sender, e) => player.Release();
            player.Start();
        }
    }
}
