namespace Infragistics.WebUI.Shared
{
    using System;
    
    #region UltraLicenseAttribute class
    //
    /// <summary>
    /// An attribute which specifies what Ultra product a component is licensed with.
    /// </summary>
    [  AttributeUsage(AttributeTargets.Class) ]
    internal sealed class UltraLicenseAttribute : UltraLicenseAttributeBase
    {
		static UltraLicenseAttribute( )
		{
			Version version = new Version( RenderPropsBase.VersionString );
			byte major = (byte)version.Major;
			byte minor = (byte)version.Minor;

			// The 19 equals to the first year of when we started this
			// Convert all numbers to a string. For double digit numbers, the
            // string needs to be 2 characters long. Add a leading zero in 
            // case its a single digit number.
            int temp = major * 3 + minor - 19;
            string nums = temp.ToString( "00" );

            products = new UltraProductInfoBase[ 8 ];

            // NetAdvantage Enterprise
            products[ 0 ] = new UltraProductInfo("NetAdvantage Enterprise", "Infragistics\\NetAdvantage\\CLR1x", "91" + nums,
                new Guid("{59498524-BF64-427E-AD92-D00FEBB0BD9B}"),
                true, ProductType.CLR1x,major,minor);

            // NetAdvantage Enterprise
            products[ 1 ] = new UltraProductInfo("NetAdvantage Enterprise", "Infragistics\\NetAdvantage\\CLR2x", "91" + nums,
                new Guid("{B61E6CFB-CDE6-4E42-9164-0FBCBAA8A7A9}"),
                true, ProductType.CLR2x,major,minor);
            

			// NetAdvantage For .NET
			products[ 2 ] = new UltraProductInfo("NetAdvantage for .Net Platform", "Infragistics\\NetAdvantage\\Net\\CLR1x", "92" + nums,
				new Guid("{89F69E68-BB6E-443A-83B8-F156E92DE48E}"),
				true, ProductType.CLR1x,major,minor);
          

			// NetAdvantage For .NET
            products[ 3 ] = new UltraProductInfo("NetAdvantage for .Net Platform", "Infragistics\\NetAdvantage\\Net\\CLR2x", "92" + nums,
                new Guid("{FCF31B8B-A325-4C88-9D25-889697B7902C}" ),
                true, ProductType.CLR2x,major,minor);
          

			// NetAdvantage For .NET
			products[ 4 ] = new UltraProductInfo("NetAdvantage for .Net (Full)", "Infragistics\\NetAdvantage\\Net\\Full\\CLR1x", "93" + nums,
				new Guid("{5DCCC87E-2C89-4F10-941F-C8A793C9E39E}"),
				true, ProductType.CLR1x,major,minor);
			

            // NetAdvantage For .NET
            products[ 5 ] = new UltraProductInfo("NetAdvantage for .Net (Full)", "Infragistics\\NetAdvantage\\Net\\Full\\CLR2x", "93" + nums,
                new Guid("{65FF9BF3-D092-44AE-8DF9-7538186926DD}" ),
                true, ProductType.CLR2x,major,minor);
            

			// NetAdvantage For ASP.NET
            products[ 6 ] = new UltraProductInfo("NetAdvantage for ASP.NET", "Infragistics\\NetAdvantage\\Net\\Full\\ASP.NET\\CLR1x", "94" + nums,
                new Guid("{98043980-9B21-402D-BC3C-BF30A86DEA31}"),
                true, ProductType.CLR1x,major,minor);
            

			// NetAdvantage For ASP.NET
            products[ 7 ] = new UltraProductInfo("NetAdvantage for ASP.NET", "Infragistics\\NetAdvantage\\Net\\Full\\ASP.NET\\CLR2x", "94" + nums,
                new Guid("{97A06D93-5B3B-47F6-9574-8E468CD26A79}" ),
                true, ProductType.CLR2x,major,minor);
		}
		
		internal UltraLicenseAttribute( string componentName ) : base( componentName ){}
		
		public override UltraProductInfoBase[] LicensedWithProducts
		{
			get{ return products; }
		}

		private static readonly UltraProductInfoBase[] products;
    }
    //
    #endregion // UltraLicenseAttribute
}
