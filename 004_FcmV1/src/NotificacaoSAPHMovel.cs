/*
 * Sends one data-only message to a device token, with Msg as its single "msg" entry and Android
 * priority chosen by Prioritario.
 */
using System;
using System.Threading.Tasks;
using FirebaseAdmin.Messaging;
using System.Collections.Generic;

namespace FcmV1
{
    public class NotificacaoSAPHMovel
    {
        /// <summary>
        /// All fields are set here. Helper is the only one that cannot be changed afterwards.
        /// </summary>
        public NotificacaoSAPHMovel(IFcmHelper helper, string msg, bool prioritario, string registrationId)
        {
            Msg = msg;
            Prioritario = prioritario;
            RegistrationId = registrationId;
            Helper = helper;
        }

        public string Msg { get; set; }
        public bool Prioritario { get; set; }
        public string RegistrationId { get; set; }
        public IFcmHelper Helper { get; }

        /// <summary>
        /// Prioritario true maps to High priority and false to Normal. No APNs settings or
        /// Notification block are added. A failure from Sender is wrapped again as FcmException
        /// with the same message.
        /// </summary>
        public async Task Enviar()
        {
            try
            {
                var message = new Message
                {
                    Data = new Dictionary<string, string>
                    { 
                        { "msg", Msg } 
                    },
                    Token = RegistrationId,
                    Android = new AndroidConfig()
                    {
                        Priority = Prioritario ? Priority.High : Priority.Normal
                    },
                };

                await Sender.SendMessage(Helper, message);
            }
            catch (Exception ex)
            {
                throw new FcmException(ex.Message);
            }
        }
    }
}
