/*
 * A parameter that carries an event flag: after the base fields, its stream holds one bool that
 * says whether the event fired. DeserializeData reads that flag and raises the "Event"
 * notification to registered listeners when it is true. TriggerEvent sets the flag, serializes,
 * and sends the text through the set-call delegate or applies it locally via SetValue.
 * SerializeData clears the flag as soon as it is written, so each trigger is written as true once.
 */
using System;
using System.ComponentModel;
using NetRpcLib;
using System.IO;
using NetDataLib;

namespace NetParamLibCS
{
    public class ParameterDocEvent : ParameterDoc
    {
        /// <summary>
        /// Raised only from DeserializeData; listeners are attached through AddEventListener and
        /// RemoveEventListener.
        /// </summary>
        private event PropertyChangedEventHandler ParameterEventTriggered;

        /// <summary>
        /// Set by TriggerEvent and cleared by SerializeData right after it is pushed, so later
        /// serializations write false until the next trigger.
        /// </summary>
        private bool triggerEvent;

        // ############# Constructors #############################
        public ParameterDocEvent(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {

            // At construction no listener is registered yet, so a true flag in the initial bytes
            // is read but announced to no one.
            bool unpackEverything = true;//This stream is ready for deserialization immediatly
            this.DeserializeData(new MemoryStream(mVariantData.GetValueBytes()), ref unpackEverything);
        }

        /// <summary>
        /// Passing false skips reading here, so a subclass can read the whole stream, including its
        /// own fields after the flag, in its own constructor.
        /// </summary>
        public ParameterDocEvent(VariantData aVariantData, SetParamCall aSetParamCall, bool deserialize)
            : base(aVariantData, aSetParamCall)
        {
            if (deserialize)
            {
                bool unpackEverything = true;//This stream is ready for deserialization immediatly
                this.DeserializeData(new MemoryStream(mVariantData.GetValueBytes()), ref unpackEverything);
            }
        }


        // ############# Public Methods ############################
        public override bool DeserializeData(MemoryStream data, ref bool unpackEverything)
        {

            // The flag follows the base fields, so this read order must match the write order in
            // SerializeData.
            if (!base.DeserializeData(data, ref unpackEverything))
                return false;

            bool trigEv = default(bool);

            try
            {
                if (!DataSerialization.GetBoolFromStream(data, ref trigEv))
                    return false;

                if (trigEv)
                {
                    if (ParameterEventTriggered != null)
                    {
                        ParameterEventTriggered(this, new PropertyChangedEventArgs("Event"));
                        // With unpackEverything false, a raised event ends with false; subclasses
                        // that stop on a false base result then skip reading their own fields.
                        if (!unpackEverything)
                            return false;
                    }
                }
            }
            catch (Exception exc)
            {
                // Exceptions are reported to the client warning manager and turned into false
                // instead of propagating.
                ClientWarningManager.get().reportException(exc);
                return false;
            }

            return true;

        }//DeserializeData()

        public override bool SerializeData(MemoryStream stream)
        {

			// Base fields are written before the flag, mirroring the read order in
			// DeserializeData.
			if (!base.SerializeData(stream))
				return false;

			try
			{
                DataSerialization.PushBoolOntoStream(stream, triggerEvent);
                triggerEvent = false;

				return true;


			}
            catch (Exception exc)
            {
                ClientWarningManager.get().reportException(exc);
                return false;
            }


        }//SerializeData()


        /// <summary>
        /// The (object, EventArgs) signature lets this method be attached directly to a .NET event.
        /// </summary>
        public void TriggerEvent(Object sender, EventArgs args)
        {

            this.triggerEvent = true;
            string stream = this.Serialize();
            // An empty serialization ends the trigger without sending anything.
            if (stream.Length == 0)
            {
                return;
            }
            // With at least one target on the delegate, the text goes out with host, name and
            // type; otherwise it is applied locally through SetValue.
            if (this.mSetParamCall != null && this.mSetParamCall.GetInvocationList().Length > 0)
            {
                this.mSetParamCall(this.mVariantData.mHostName, this.mVariantData.mParameterName, this.mVariantData.mParameterType, stream);
            }
            else
            {
                SetValue(stream);
            }

        }


        public void RemoveEventListener(PropertyChangedEventHandler listener)
        {
            this.ParameterEventTriggered -= listener;
        }

        public void AddEventListener(PropertyChangedEventHandler listener)
        {
            // Removing first keeps a handler from being registered twice; removing an absent
            // handler has no effect.
            this.ParameterEventTriggered -= listener;
            this.ParameterEventTriggered += listener;
        }


    }//class ParameterDocEvent
}
