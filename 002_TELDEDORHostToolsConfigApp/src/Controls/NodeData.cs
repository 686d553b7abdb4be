using TELDEDOR.Hyd.ConfigurationTools;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using System.Collections.Generic;
using System.Collections.Specialized;
using System;
using System.Text;

namespace TELDEDOR.HostTools.ConfigApp.Controls
{
    /// <summary>
    /// The NodeData class encapsulates tree node data storage and retrieval.
    /// </summary>
    public class NodeData
    {
        #region Fields
        private readonly FrameworkFacade mFrameworkFacade;
        private readonly Subsystem mSubsystem;
        private readonly Metadata mMetadata;
        #endregion Fields

        #region Properties
        /// <summary>
        /// Property NodeData.Subsystem (Subsystem, readonly)
        /// </summary>
        /// <value>
        /// The Subsystem property gets the <see cref="TELDEDOR.Hyd.ConfigurationTools.Subsystem"/> enum value used by the node.
        /// </value>
        public Subsystem Subsystem { get { return mSubsystem; } }

        /// <summary>
        /// Property NodeData.Metadata (Metadata, readonly)
        /// </summary>
        /// <value>
        /// The Metadata property gets the configuration data <see cref="TELDEDOR.Hyd.ConfigurationTools.Metadata"/> used by the node.
        /// </value>
        public Metadata Metadata { get { return mMetadata; } }

        /// <summary>
        /// Property NodeData.PopulatedLayers (BitVector32, readonly)
        /// </summary>
        /// <value>
        /// The PopulatedLayers property gets the BitVector32 indication of populated layers for the node,
        /// corresponding to the LayerIndex enum values.
        /// </value>
        public BitVector32 PopulatedLayers
        {
            get
            {
                MessageHandler.DebugEntry();
                
                BitVector32 bv = new BitVector32();

                // Assumes the LayerIndex values between Default and Application are contiguous, so
                // every layer in that range is visited once.
                for (LayerIndex layer = LayerIndex.Default; layer <= LayerIndex.Application; ++layer)
                {
                    if (IsLayerPopulated(layer))
                    {
                        // The indexer takes a bit mask, not a bit number: a layer whose value is 2
                        // sets mask 4. Layer values must stay below 32 to fit the vector.
                        bv[1 << (int)layer] = true;
                    }
                }

                MessageHandler.DebugExit(bv);
                return bv;
            }
        }

        /// <summary>
        /// Property NodeData.HasValuesAboveDefaultLayer (bool, readonly)
        /// </summary>
        /// <value>
        /// The HasValuesAboveDefaultLayer property determines the actual PSID storage requirements resulting from overridden data.
        /// </value>
        public bool HasValuesAboveDefaultLayer
        {
            get
            {
                bool rtn = false;

                // Default is skipped, so only override layers from Base upward count. The loop
                // stops at the first layer holding a value.
                for (LayerIndex layerIndex = LayerIndex.Base; layerIndex <= LayerIndex.Application; ++layerIndex)
                {
                    if (mFrameworkFacade.HasValue(mSubsystem, mMetadata.Psid, (int)layerIndex))
                    {
                        rtn = true;
                        break;
                    }
                }

                return rtn;
            }
        }
        #endregion Properties

        /// <summary>
        /// The static <see cref="ShowLastFrameworkError(string, string)"/> method displays a dialog box containing details
        /// of the last reported framework error.
        /// </summary>
        /// <param name="callingMethod">The calling module name for debug purposes.</param>
        /// <param name="context">The context in which the error occurred.</param>
        public static void ShowLastFrameworkError(string callingMethod, string context)
        {
            MessageHandler.DebugEntry();

            // Passing an empty string means no separator or extra text is appended.
            ShowLastFrameworkError(callingMethod, context, string.Empty);

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// The static <see cref="ShowLastFrameworkError(string, string, string)"/> method displays a
        /// dialog box containing details of the last reported framework error, along with
        /// additional display text.
        /// </summary>
        /// <param name="callingMethod">The calling module name for debug purposes.</param>
        /// <param name="context">The context in which the error occurred.</param>
        /// <param name="additionalText">Additional text to be displayed with the error message.</param>
        public static void ShowLastFrameworkError(string callingMethod, string context, string additionalText)
        {
            MessageHandler.DebugEntry();

            StringBuilder builder = new StringBuilder();
            builder.Append(MetadataHelpers.LastFrameworkError);

            if (!string.IsNullOrEmpty(additionalText))
            {
                // The doubled '\r' leaves an empty entry after the split below, which shows as a
                // blank line between the error and the extra text.
                builder.Append("\r\r");
                builder.Append(additionalText);
            }

            string mergedErrorMessage = builder.ToString();

            // The calling method name only reaches the debug log, not the dialog.
            MessageHandler.DebugEnhancedFormat("Error in {0}, {1}\r{2}", callingMethod, context, mergedErrorMessage);

            TELDEDOR.HostTools.Common.Controls.MultilineErrorMessage multiline = new TELDEDOR.HostTools.Common.Controls.MultilineErrorMessage();
            multiline.Text = TELDEDOR.HostTools.Common.Util.AssemblyInfo.Title();
            // Each '\r'-separated piece becomes one dialog line. Trim drops leading and trailing
            // whitespace, so no empty first or last line appears.
            multiline.Show(context, mergedErrorMessage.Trim().Split(new char[] { '\r' }));

            MessageHandler.DebugExit();
        }

        #region Methods
        /// <summary>
        /// The Private Constructor prevents external instantiation.
        /// </summary>
        private NodeData() { }
        
        /// <summary>
        /// The Public <see cref="NodeData"/> constructor performs necessary initialisation.
        /// </summary>
        /// <param name="frameworkFacade">An instance of <see cref="FrameworkFacade"/>.</param>
        /// <param name="subsystem">A <see cref="Subsystem"/> value.</param>
        /// <param name="metadata">A <see cref="Metadata"/> object.</param>
        public NodeData(FrameworkFacade frameworkFacade, Subsystem subsystem, Metadata metadata)
        {
            MessageHandler.DebugEntry();
            
            mFrameworkFacade = frameworkFacade;
            mSubsystem = subsystem;
            mMetadata = metadata;

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// The <see cref="GetValues"/> method fetches a node's configuration data.
        /// </summary>
        /// <param name="layerIndex">The layer from which to fetch the data.</param>
        /// <param name="indexes">The indexing values for the node.</param>
        /// <param name="values">The output <see cref="KeyValuePair{TKey, TValue}"/> containing the configuration data.</param>
        /// <returns>
        /// Returns boolean indicating whether the node data could be successfully fetched.
        /// </returns>
        public bool GetValues(LayerIndex layerIndex, int[] indexes, out KeyValuePair<string, object> values)
        {
            MessageHandler.DebugEntry();

            // Sets the node name with a null value first, so the out parameter is defined on every
            // path that returns false before deserializing.
            values = new KeyValuePair<string,object>(mMetadata.Name, null);

            bool rtn = false;

            string htfText = string.Empty;

            // An unpopulated layer returns false without reading anything from the framework.
            if (IsLayerPopulated(layerIndex))
            {
                // The Default layer is read through GetDefault, which takes no layer number.
                if (LayerIndex.Default == layerIndex)
                {
                    htfText = mFrameworkFacade.GetDefault(mSubsystem, mMetadata.Psid, indexes);
                }
                else
                {
                    htfText = mFrameworkFacade.GetValue(mSubsystem, mMetadata.Psid, indexes, (int)layerIndex);
                }

                if (!string.IsNullOrEmpty(htfText))
                {
                    try
                    {
                        HtfText htfTextConverter = new HtfText(mMetadata);
                        rtn = htfTextConverter.Deserialize(htfText, out values);
                    }
                    catch (ArgumentException ex)
                    {
                        // Only ArgumentException is caught and logged, leaving the result false.
                        // Other exceptions reach the caller.
                        MessageHandler.DebugBasic("Exception", ex);
                    }
                }
                else
                {
                    MessageHandler.DebugBasic("No values found");
                }
            }

            MessageHandler.DebugExit(rtn);
            return rtn;
        }

        /// <summary>
        /// The <see cref="GetHtfText"/> method obtains the HTF text for node data.
        /// </summary>
        /// <param name="values">A <see cref="KeyValuePair{TKey, TValue}"/> containing the config data.</param>
        /// <param name="commentStyle">The required comment style, as an <see cref="HtfText.CommentStyles"/> value.</param>
        /// <returns>
        /// Returns HTF representation of the node data.  If no data is found, the returned string is
        /// empty.
        /// </returns>
        public string GetHtfText(KeyValuePair<string, object> values, HtfText.CommentStyles commentStyle)
        {
            MessageHandler.DebugEntry();

            string htfText = string.Empty;

            HtfText htfTextConverter = new HtfText(mMetadata);
            htfText = htfTextConverter.Serialize(values, commentStyle);

            // Serialized text is normalised in this order. Drop one leading backslash-CR pair,
            // trim stray '\n' the removal may expose, then turn the remaining pairs into
            // Environment.NewLine. For example, "\\\rA\\\rB" becomes "A" + NewLine + "B".
            // Replacing first would leave a leading newline instead.
            htfText = htfText.Trim();

            if (htfText.StartsWith("\\\r", StringComparison.Ordinal))
            {
                htfText = htfText.Substring(2);
            }

            htfText = htfText.Trim('\n');

            htfText = htfText.Replace("\\\r", Environment.NewLine);

            MessageHandler.DebugExit(htfText);

            return htfText;
        }

        /// <summary>
        /// The <see cref="InheritedLayerIndex"/> method determines the highest populated layer
        /// at or beneath a specified layer
        /// </summary>
        /// <param name="layerIndex">The layer from which to count down.</param>
        /// <returns>
        /// Returns the index of the inherited layer, or <see cref="LayerIndex.Invalid"/> if no
        /// layer is populated at or below the specified layer.
        /// </returns>
        public LayerIndex InheritedLayerIndex(LayerIndex layerIndex)
        {
            MessageHandler.DebugEntry();

            LayerIndex rtn = LayerIndex.Invalid;

            // A layer outside Default..Application returns Invalid without querying the framework.
            if ((LayerIndex.Default <= layerIndex) && (layerIndex <= LayerIndex.Application))
            {
                rtn = layerIndex;
                
                // Walks down while above Default and stops at the first layer with a value. If the
                // starting layer is Default, the loop never runs.
                while (LayerIndex.Default < rtn)
                {
                    if (mFrameworkFacade.HasValue(mSubsystem, mMetadata.Psid, (int)rtn))
                    {
                        break;
                    }
                    
                    --rtn;
                }

                // Reaching Default says nothing about content, because Default is checked with
                // HasAnyDefault rather than HasValue. Without any default, no layer supplies the
                // value.
                if (rtn == LayerIndex.Default)
                {
                    if (!mFrameworkFacade.HasAnyDefault(mSubsystem, mMetadata.Psid))
                    {
                        rtn = LayerIndex.Invalid;
                    }
                }
            }

            MessageHandler.DebugExit(rtn);

            return rtn;
        }

        /// <summary>
        /// The <see cref="IsLayerPopulated"/> method is a convenience method wrapping one of framework services.
        /// </summary>
        /// <param name="layerIndex">The layer to be interrogated.</param>
        /// <returns>
        /// Returns boolean indicating whether the layer is populated.
        /// </returns>
        public bool IsLayerPopulated(LayerIndex layerIndex)
        {
            MessageHandler.DebugEntry();

            bool rtn = false;

            // Default has no layer number query of its own, so any default for the PSID counts as
            // populated.
            if (LayerIndex.Default == layerIndex)
            {
                rtn = mFrameworkFacade.HasAnyDefault(mSubsystem, mMetadata.Psid);
            }
            else
            {
                rtn = mFrameworkFacade.HasValue(mSubsystem, mMetadata.Psid, (int)layerIndex);
            }

            MessageHandler.DebugExit(rtn);

            return rtn;
        }

        /// <summary>
        /// The <see cref="SetValue"/> method is a thin wrapper around the framework's eponymous method.
        /// </summary>
        /// <param name="device">The device number.</param>
        /// <param name="store">The store identifier.</param>
        /// <param name="layerIndex">The layer to be set.</param>
        /// <param name="indexes">The indexes of the entry in the map.</param>
        /// <param name="htfText">The data to be set.</param>
        /// <returns>
        /// Returns boolean indicating whether the save succeeded.
        /// </returns>
        public bool SetValue(int device, int store, LayerIndex layerIndex, int[] indexes, string htfText)
        {
            MessageHandler.DebugEntry();

            // The facade takes indexes before device and store, unlike this method's parameter
            // order. The layer is passed as its int value.
            bool rtn = mFrameworkFacade.SetValue(mSubsystem, mMetadata.Psid, indexes, device, store, (int)layerIndex, htfText);

            MessageHandler.DebugExit(rtn);

            return rtn;
        }
        #endregion Methods
   }
}
