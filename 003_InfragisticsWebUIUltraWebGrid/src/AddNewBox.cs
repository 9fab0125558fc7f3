using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>
	/// Class which stores attributes of the Add New box
	/// </summary>
	public class AddNewBox : SpecialBoxBase
	{

		#region Constructor

		/// <summary>
		/// Constructor
		/// </summary>
		public AddNewBox()
		{
			// Load the resource once in the Constructor
			string resString = SR.GetString( "IV_AddNewBox_P_Prompt" );
			if ( resString != promptDefault )
				this.Prompt = resString;
		}

		internal const string promptDefault = "Add...";

		#endregion // Constructor


		/// <summary>
		/// Gets or sets the prompt of the AddNewBox
		/// </summary>
		[NotifyParentProperty(true), LocalizedDescription("LD_AddNewBox_P_Prompt")]				
        [ DefaultValue( promptDefault ), Localizable( true ) ]
        public string Prompt
		{
			get
			{
				object val = this.ViewState["Prompt"];
                
                return ( val != null ) ? (string) val : promptDefault;
			}

			set
			{
				this.ViewState["Prompt"] = value;
			}
		}


		/// <summary>
		/// Gets or sets the location of the AddNewBox
		/// </summary>
		[DefaultValue(BoxLocation.Bottom)] 		
		[NotifyParentProperty(true), LocalizedDescription("LD_AddNewBox_P_Location")]		
		public BoxLocation Location
		{
			get
			{
				object val = this.ViewState["Location"];

				return (val != null) ? (BoxLocation) val : BoxLocation.Bottom;
			}

			set
			{
				this.ViewState["Location"] = value;
			}
		}

		#region Add new button GridItemStyle

		private GridItemStyle buttonStyle = null;
		private GridItemStyle buttonStyleMerged = null;

		/// <summary>
		/// Allows you to set the attributes of the Add New button .
		/// </summary>
		[ Editor("Infragistics.WebUI.Design.StyleEditor, " + Infragistics.WebUI.Shared.AssemblyVersion.AssemblyRef, typeof(System.Drawing.Design.UITypeEditor)) ]
        [ NotifyParentProperty( true ) ]
        [ DesignerSerializationVisibility( DesignerSerializationVisibility.Content ) ] 
        [ LocalizedDescription("LD_AddNewBox_P_ButtonStyle") ]
        [ PersistenceMode( PersistenceMode.InnerProperty ) ]
        public GridItemStyle ButtonStyle
		{
			get
			{
				// Pass whether the view state is being tracked or not.
				if (null == buttonStyle)
				{
					this.buttonStyle = new GridItemStyle(this.IsTrackingViewState);

					if ( lo != null )
						lo.AppStylingParticipant.PreRegisterStyle(this.buttonStyle, null, GridStyleRole.AddNewBtn, GridStyleReservedOn.ItemSpecial);
				}

				return this.buttonStyle;
			}
		}

		/// <summary>
		/// Returns the HeaderStyle property. The get accessor creates a new object if
		/// none exists before returning.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		internal GridItemStyle ButtonStyleMerged
		{
			get
			{
                if (this.buttonStyleMerged == null)
				{
					this.buttonStyleMerged = new GridItemStyle();

					if (this.HasButtonStyle)					
						this.buttonStyleMerged.CopyFrom(this.ButtonStyle);

					if (this.lo.MergeStyles)
						this.buttonStyleMerged.MergeWith(this.lo.HeaderStyleMerged);
				}

				return this.buttonStyleMerged;
			}
			set
			{
				this.buttonStyleMerged = value;
			}
		}

		/// <summary>
		/// Indicates whether the ButtonStyle component has any information to serialize.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool HasButtonStyle 
		{ 
			get { return null != this.buttonStyle; }
		}

		#endregion
				
		#region Hidden

		/// <summary>
		/// Specifies whether the AddNewBox is hidden or not
		/// </summary>
		[NotifyParentProperty(true), LocalizedDescription("LD_AddNewBox_P_Hidden")]
				
		[DefaultValue(true)] 
		public bool Hidden
		{
			get
			{
				object val = this.ViewState["Hidden"];

                return ( val != null ) ? (bool) val : true;
			}

			set
			{	
				if (this.lo == null ||
					this.lo.ReadOnly != ReadOnly.DisplayOnly ||
					value == true)
				{
					this.ViewState["Hidden"] = value;
				}
			}
		}
		#endregion

		#region View

		/// <summary>
		/// Specifies the view style of the AddNewBox
		/// </summary>
		[NotifyParentProperty(true), LocalizedDescription("LD_AddNewBox_P_View")]									
		[DefaultValue(AddNewBoxView.Full)]
		public AddNewBoxView View
		{
			get
			{
				object val = this.ViewState["View"];

                return ( val != null ) ? (AddNewBoxView) val : AddNewBoxView.Full;
			}

			set
			{
				this.ViewState["View"] = value;
			}
		}
		#endregion

		#region Misc


		/// <summary>
		/// Resets the AddNewBox and all of its properties to default values
		/// </summary>
		public override void Reset()
		{
			base.Reset ();

            // Clear the button style when resetting.
            //
			this.buttonStyle = null;
		}		


		/// <summary>
		/// Copies all the properties from the passed in AddNewBox.
		/// </summary>
		/// <param name="passin">The object to copy from</param>
		public override SpecialBoxBase CopyFrom(SpecialBoxBase passin)
		{
            if ( !(passin is AddNewBox) )
                return null;

			if (passin == this) return this;

			// call the base class CopyFrom()
			AddNewBox passinAsAddNewBoxOverride = (AddNewBox)passin;
			base.CopyFrom (passin);

			if (this.HasButtonStyle) ((System.Web.UI.WebControls.Style)this.ButtonStyle).Reset();
			if (passinAsAddNewBoxOverride.HasButtonStyle) 
				this.ButtonStyle.CopyFrom(passinAsAddNewBoxOverride.ButtonStyle);

			this.View     = passinAsAddNewBoxOverride.View;
			this.Hidden   = passinAsAddNewBoxOverride.Hidden;
			this.Prompt   = passinAsAddNewBoxOverride.Prompt;
			this.Location = passinAsAddNewBoxOverride.Location;

			return this;	
		}

		#endregion

		#region ToString

		/// <summary>
		/// ToString Function.
		/// </summary>
		/// <returns>
		/// string.Empty
		/// </returns>
		public override string ToString()
		{
			return string.Empty;
		}

		#endregion
		#region State Handling

		/// <summary>
		/// Overridden. Signals the object to start tracking state changes.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable( false )]
		public override void TrackViewState()
		{
			base.TrackViewState();

			if ( this.HasButtonStyle ) ( (System.Web.UI.IStateManager)this.ButtonStyle ).TrackViewState( );
		}

		/// <summary>
		/// Implementation of this method loads the object's state from ViewState.
		/// </summary>
		/// <param name="savedState"></param>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable( false )]
		public override void LoadViewState(object savedState)
		{
			object[] myState = null;
			object baseState = null;

			if (savedState != null)
			{
				myState = (object[])savedState;

				if (myState.Length != 2)
				{
					throw new ArgumentException(SR.GetString("LE_InvalidViewstate"));
				}

				baseState = myState[ 0 ];
			}

			base.LoadViewState( baseState );

			if ( myState != null && null != myState[ 1 ] ) ( (System.Web.UI.IStateManager)this.ButtonStyle ).LoadViewState( myState[ 1 ] );
		}

		/// <summary>
		/// Implementation of this method saves the state to ViewState.
		/// </summary>
		/// <returns></returns>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable( false )]
		public override object SaveViewState()
		{
			object[] myState = null;
			
			object  baseState = null;
			object  buttonStyleState = null;

			baseState = base.SaveViewState();

			if ( this.HasButtonStyle ) buttonStyleState = ( (System.Web.UI.IStateManager)this.ButtonStyle ).SaveViewState();

			if ( baseState != null || buttonStyleState != null )
			{
				myState = new object[2];  //0 & 1
				myState[0] = baseState;
				myState[1] = buttonStyleState;
			}

			return myState;
		}

		#endregion // State Handling

		#region EditableControlBase2 Overrides

		#region HasChanges

		/// <summary>
		/// Overridden. Indicates whether the component has any
		/// changes which can be saved.
		/// </summary>
		/// <returns>Returns true if the set of properties now being rendered is different from (or not the same as) the set being persisted in any way as a result of PerformAction
		///      or property settings.</returns>		
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable( false )]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public override bool HasChanges
		{
			get
			{
				return base.HasChanges || 
					this.HasButtonStyle && this.ButtonStyle.HasChanges;
			}
		}

		#endregion // HasChanges

		#region CreateBackup

		/// <summary>
		/// Creates backup of the current values that can be restored via a call to Rollback. 
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public override void CreateBackup()
		{
			base.CreateBackup();

			if ( this.HasButtonStyle )
				this.ButtonStyle.CreateBackup();
		}

		#endregion // CreateBackup

		#region Commit

		/// <summary>
		/// Makes the current state of the component as the valid state that can be persisted.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public override void Commit()
		{
			base.Commit();

			if ( this.HasButtonStyle )
				this.ButtonStyle.Commit();
		}

		#endregion // Commit

		#region Rollback

		/// <summary>
		/// Rolls back any uncommitted changes.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public override void Rollback()
		{
			base.Rollback();

			if ( this.HasButtonStyle )
				this.ButtonStyle.Rollback();
		}

		#endregion // Rollback

		#endregion // EditableControlBase2 Overrides
	}
}
