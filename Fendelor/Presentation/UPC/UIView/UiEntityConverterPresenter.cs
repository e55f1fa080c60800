/*
 * Converts a collection of entities with the converter chosen by an enum value and hands the
 * result to the view. It uses the parameterless base constructor, so no NeedDataSource handler is
 * wired, and its cache key and data source overrides throw NotSupportedException.
 */
using System;
using System.Collections.ObjectModel;
using Fendelor.Presentation;


namespace Fendelor.Presentation.UPC.UIView
{
    public class UIEntityConverterPresenter<InitialType, ConvertedType> : DataSourcePresenter<Collection<IConvertibleType>>
        where ConvertedType : InitialType
    {
        #region Variables
        private readonly IUIEntityConverterView<ConvertedType> _view;
        #endregion Variables

        #region Constructors
        public UIEntityConverterPresenter(IUIEntityConverterView<ConvertedType> view)
        {
            if (view == null)
            {
                throw new Exception("The view can not be null.");
            }
            _view = view;
        }

        #endregion Constructors

        #region Methods
        public void ConvertEntities(Collection<InitialType> EntitiesToConvert, Enum ConverterAttributeParent)
        {
            IEntityViewConverter<InitialType, ConvertedType> converter = UIConverterFactory.GetConverter<InitialType, ConvertedType>(ConverterAttributeParent);
            if (converter == null)
            {
                // Setting the result to null when no converter is attached keeps an earlier
                // conversion from staying on the view.
                _view.ConvertedEntities = null;
                return;
            }
            _view.ConvertedEntities = converter.ConvertData(EntitiesToConvert);
        }
        #endregion Methods

        #region Overrides
        /// <summary>
        /// A read of the inherited DataSource property reaches one of these overrides and throws;
        /// GetDataSource then logs the error, raises PresenterError and returns an empty
        /// collection.
        /// </summary>
        protected override string GetMasterCacheKey()
        {
            throw new NotSupportedException();
        }

        protected override Collection<IConvertibleType> GetPresenterDataSource()
        {
            throw new NotSupportedException();
        }


        #endregion

    }
}
