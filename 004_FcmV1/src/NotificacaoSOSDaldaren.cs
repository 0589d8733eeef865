/*
 * Sends one notification to a device token with a title, a body, and CodChamado and Modo as string
 * data. It can optionally limit how long FCM keeps the message for Android.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using FirebaseAdmin.Messaging;

namespace FcmV1
{
    public class NotificacaoSOSDaldaren
    {
        private const string FIREBASE_NAME = "SOSDaldaren";

        public string Corpo { get; set; }
        public string Titulo { get; set; }
        public string RegistrationId { get; set; }
        public int CodChamado { get; set; }
        public int Modo { get; set; }
        /// <summary>
        /// Counted in minutes and applied to Android only.
        /// </summary>
        public int? TimeToLive { get; set; }
        public IFcmHelper Helper { get; }

        public NotificacaoSOSDaldaren(IFcmHelper helper)
        {
            Helper = helper;
        }

        /// <summary>
        /// A TimeToLive of 30 gives a 30-minute Android time to live. When it is null no
        /// AndroidConfig is set, so FCM's default lifetime and priority apply. Errors from building
        /// or sending are wrapped again as FcmException.
        /// </summary>
        public async Task Enviar()
        {
            try
            {
                var message = new Message
                {
                    Data = new Dictionary<string, string>
                    {
                        { "CodChamado", CodChamado.ToString() },
                        { "Modo", Modo.ToString() }
                    },
                    Token = RegistrationId,
                    Notification = new Notification()
                    {
                        Title = Titulo,
                        Body = Corpo,
                    },
                };

                if (TimeToLive.HasValue)
                {
                    message.Android = new AndroidConfig()
                    {
                        TimeToLive = TimeSpan.FromMinutes(TimeToLive.Value),
                    };
                }

                await Sender.SendMessage(Helper, message);
            }
            catch (Exception ex)
            {
                throw new FcmException(ex.Message);
            }
        }
    }
}
