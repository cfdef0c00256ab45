/*
 * Plays one of three short sound files as audible feedback. Each call creates a new player, loads
 * the named wav file, starts playback and returns without waiting for the sound to end. Any
 * exception from creating, loading or playing is caught and dropped, so a missing or unplayable
 * sound never reaches the caller.
 */
using System;

using Plugin.SimpleAudioPlayer;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class AudioPlayer
    {
        public static void EmitSuccess()
        {
            try
            {
                var pScanSuccess = CrossSimpleAudioPlayer.CreateSimpleAudioPlayer();
                pScanSuccess.Load("Success.wav");

                pScanSuccess.Play();
            }
            catch (Exception ex)
            {

            }
        }
        public static void EmitFailure()
        {
            try
            {
                var pScanFailure = CrossSimpleAudioPlayer.CreateSimpleAudioPlayer();
                pScanFailure.Load("Failure.wav");

                pScanFailure.Play();
            }
            catch (Exception ex)
            {

            }
        }
        public static void EmitAlert()
        {
            try
            {
                var pScanFailure = CrossSimpleAudioPlayer.CreateSimpleAudioPlayer();
                pScanFailure.Load("Alert.wav");

                pScanFailure.Play();
            }
            catch (Exception ex)
            {

            }
        }
    }
}
